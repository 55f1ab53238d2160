' STAND-IN for the counter server, which can't be had here. It takes the services' requests as an
' HTTP proxy on a loopback port (Config.ini PROXY IP and PORTA point at it) and answers from the
' data folder given at its start:
'   mib.php?modelo=M   M's definition from mib\M.txt, as "[M]<BR>serie=OID<BR>...", or ND
'   update.php?tipo=T  T's version from versoes.txt (tipo=versao lines), or ERRO
'   <name>.zip         the file of that name from downloads\
'   leitura.php        the reading, appended to leituras.txt; answers OK
' Use: mono Servidor.exe PORT DATAFOLDER
Imports System.IO
Imports System.Net

Public Module Servidor

    Sub Main(ByVal args() As String)
        Iniciar(CInt(args(0)), args(1))
        Console.WriteLine("Servidor de contadores (stand-in) na porta " & args(0) & ", dados em " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Iniciar(ByVal porta As Integer, ByVal pasta As String) As HttpListener
        Dim ouvinte As New HttpListener
        ouvinte.Prefixes.Add("http://*:" & porta & "/")
        ouvinte.Start()
        Dim atendimento As New Threading.Thread(Sub() Atender(ouvinte, pasta))
        atendimento.IsBackground = True
        atendimento.Start()
        Return ouvinte
    End Function

    Private Sub Atender(ByVal ouvinte As HttpListener, ByVal pasta As String)
        While ouvinte.IsListening
            Dim contexto As HttpListenerContext
            Try
                contexto = ouvinte.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Responder(contexto, pasta)
            Catch ex As Exception
                Console.WriteLine("ERRO - " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub Responder(ByVal contexto As HttpListenerContext, ByVal pasta As String)
        Dim pedido As HttpListenerRequest = contexto.Request
        Dim nome As String = Path.GetFileName(pedido.Url.AbsolutePath)
        Dim texto As String = Nothing
        Dim corpo() As Byte = Nothing
        Select Case nome.ToLower
            Case "mib.php"
                Dim modelo As String = pedido.QueryString("modelo")
                Dim arquivo As String = Path.Combine(pasta, "mib", modelo.ToUpper & ".txt")
                texto = If(File.Exists(arquivo), "[" & modelo & "]<BR>" & String.Join("<BR>", File.ReadAllLines(arquivo)), "ND")
            Case "update.php"
                texto = "ERRO"
                For Each linha In File.ReadAllLines(Path.Combine(pasta, "versoes.txt"))
                    Dim partes() As String = linha.Split("="c)
                    If partes.Length = 2 AndAlso partes(0).Trim.ToLower = pedido.QueryString("tipo").ToLower Then texto = partes(1)
                Next
            Case "leitura.php"
                Dim leitura As String = Uri.UnescapeDataString(pedido.Url.Query.TrimStart("?"c))
                File.AppendAllText(Path.Combine(pasta, "leituras.txt"), leitura & vbLf)
                Console.WriteLine("LEITURA - " & leitura)
                texto = "OK"
            Case Else
                Dim arquivo As String = Path.Combine(pasta, "downloads", nome)
                If nome.ToLower.EndsWith(".zip") AndAlso File.Exists(arquivo) Then corpo = File.ReadAllBytes(arquivo)
        End Select
        Console.WriteLine(pedido.HttpMethod & " " & pedido.Url.ToString)
        If texto IsNot Nothing Then corpo = Text.Encoding.UTF8.GetBytes(texto)
        If corpo Is Nothing Then
            contexto.Response.StatusCode = 404
        Else
            contexto.Response.OutputStream.Write(corpo, 0, corpo.Length)
        End If
        contexto.Response.Close()
    End Sub

End Module
