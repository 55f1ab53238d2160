Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Estado do serviço e funções comuns: log, acesso HTTP pelo proxy e leitura SNMP.
''' </summary>
Module fnc

    Public versaoatual As String = ""
    ''' <summary>
    ''' When this holds "V1", GetPage sends its requests as HTTP/1.0; any other value keeps the
    ''' request's default version.
    ''' </summary>
    Public Mododebug As String = "0" 'Diagnostica do sistema 1 para ligado 0 para desligado'
    Public protocolohttp As String = "0"
    ''' <summary>
    ''' Hour of the daily scheduled reading, kept as text in hours:minutes form.
    ''' </summary>
    Public horaleituranahora As String = "23:50"
    Public ipslidos As String = ""
    Public novosips As Boolean = False
    Public nomecompleto As String = ""

    ''' <summary>
    ''' "ND" in these three means "not configured" and is checked by GetPage. Lerproxy fills them
    ''' from Config.ini, with USUARIO and SENHA already decrypted.
    ''' </summary>
    Public endproxy As String = "ND"
    Public userproxy As String = "ND"
    Public passproxy As String = "ND"

    ' Página do servidor de contadores que recebe as leituras, no mesmo host de mib.php.
    Public siteglobal As String = "http://contador.example/newcontador/leitura.php"

    ''' <summary>
    ''' Trims any trailing separators and appends exactly one, so callers can concatenate file names
    ''' directly whether or not the base directory ends in a separator.
    ''' </summary>
    Function diratual() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Always echoes to the console, but writes to the log file only when Mododebug is "1".
    ''' Exceptions are swallowed so that logging never breaks the caller.
    ''' </summary>
    Sub Logdebug(ByVal titulo As String, ByVal msg As String)
        Try

            Console.WriteLine(titulo & " - " & msg)

            If Mododebug = 1 Then
                Gravalog("DEBUG - ", titulo & " - " & msg)
            End If
        Catch ex As Exception
            Console.WriteLine("LOGDEBUG - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Unlike Logdebug, this writes to the "ERRO - " file whatever Mododebug holds.
    ''' </summary>
    Sub LogPage(ByVal msg As String)
        Try
            Gravalog("ERRO - ", msg)
        Catch ex As Exception
            Console.WriteLine("LOGPAGE - " & ex.ToString())
        End Try
    End Sub

    ' Acrescenta a linha ao log\<prefixo>d-m-yyyy.txt.
    Private Sub Gravalog(ByVal prefixo As String, ByVal linha As String)
        ' The log folder is created on first use.
        If Not Directory.Exists(diratual() & "log") Then
            Directory.CreateDirectory(diratual() & "log")
        End If

        ' Day and month are not zero-padded, so day 5 of month 3 gives "5-3-" followed by the
        ' year; the tests build the same name to find the log.
        Dim file As String = DateTime.Now.Day & "-" & DateTime.Now.Month & "-" & DateTime.Now.Year & ".txt"
        Dim datahora As String = DateTime.Now.Date & " - " & DateTime.Now.Hour & ":" & DateTime.Now.Minute
        Dim arquivo As String = diratual() & "log\" & prefixo & file
        ' Opens in append mode and closes after each line, so no handle stays open between calls.
        Dim writer As StreamWriter = New StreamWriter(arquivo, True)
        writer.WriteLine(datahora & " - " & linha)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Busca a página pelo proxy do Config.ini; devolve "ERRO" quando a requisição falha, o que
    ''' também vai para LogPage quando <paramref name="registraerro"/> é True (o envio de uma leitura).
    ''' </summary>
    Public Function GetPage(ByVal pageUrl As String, ByVal registraerro As Boolean) As String
        Try

            ' If Config.ini gives no proxy address, an address-less WebProxy is used. Its
            ' credentials are the process defaults unless both the user and the password hold real
            ' values.
            Dim wbp As New WebProxy
            wbp.BypassProxyOnLocal = True

            If endproxy = "ND" Or endproxy = "" Then
                If userproxy = "ND" Or passproxy = "ND" Then
                    wbp.Credentials = CredentialCache.DefaultCredentials
                Else
                    wbp.Credentials = New NetworkCredential(userproxy, passproxy)
                End If
            Else
                ' Replaces the object built above; the True argument keeps local addresses off the
                ' proxy, as the earlier property did.
                wbp = New WebProxy(endproxy, True)
                If userproxy = "ND" Or passproxy = "ND" Then
                    wbp.Credentials = CredentialCache.DefaultCredentials
                Else
                    wbp.Credentials = New NetworkCredential(userproxy, passproxy)
                End If
            End If
            Dim html As String = ""
            Dim objrequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(pageUrl), System.Net.HttpWebRequest)
            objrequest.Proxy = wbp
            If protocolohttp = "V1" Then
                objrequest.ProtocolVersion = HttpVersion.Version10
            End If

            ' Nine-second timeout; a timeout throws and lands in the Catch, which returns "ERRO".
            objrequest.Timeout = 9000
            Dim objResponse As HttpWebResponse = DirectCast(objrequest.GetResponse(), System.Net.HttpWebResponse)
            Using objReader As StreamReader = New StreamReader(objResponse.GetResponseStream())
                html = objReader.ReadToEnd()
            End Using
            Logdebug("GETPAGE", html)
            objResponse.Close()
            ' Order matters: the space entities are replaced before any bare "&", or they would no
            ' longer match. For example, "a&#32;b&c" becomes "a bEc", so callers never see "&" in
            ' the body.
            html = Replace(html, "&#032;", " ")
            html = Replace(html, "&#32;", " ")
            html = Replace(html, "&", "E")
            Return html
        Catch ex As Exception
            Logdebug("GETPAGE", "ERRO " & ex.Message)
            If registraerro Then
                LogPage(nomecompleto & " - GETPAGE - " & pageUrl & " - " & ex.Message)
            End If
            ' Every failure, including an HTTP error status (GetResponse throws on those), yields
            ' this marker, so callers must compare against "ERRO".
            Return "ERRO"
        End Try
    End Function

    ''' <summary>
    ''' SNMP v1 GET (comunidade public, UDP 161) de um OID; devolve o valor como texto ou "ND"
    ''' quando o equipamento não responde ou não tem o OID.
    ''' </summary>
    Public Function pega(ByVal ip As String, ByVal oid As String) As String
        Try
            ' Each call uses its own socket; Connect on UDP only fixes the remote end for Send and
            ' Receive.
            Using udp As New UdpClient()
                ' A silent device raises a timeout after 2 s, as does a malformed reply during
                ' parsing; both end in "ND".
                udp.Client.ReceiveTimeout = 2000
                udp.Connect(ip, 161)
                Dim pedido() As Byte = Pedidosnmp(oid)
                udp.Send(pedido, pedido.Length)
                Dim origem As IPEndPoint = Nothing
                Return Respostasnmp(udp.Receive(origem))
            End Using
        Catch ex As Exception
            Return "ND"
        End Try
    End Function

    ' Um campo BER: tipo, tamanho e conteúdo.
    Private Function Ber(ByVal tipo As Byte, ByVal conteudo As IEnumerable(Of Byte)) As Byte()
        ' Uses the short length form under 128 bytes, otherwise 0x82 plus two bytes, so content is
        ' limited to 65535 bytes. For example, 200 bytes gives 82 00 C8.
        Dim dados() As Byte = conteudo.ToArray
        Dim campo As New List(Of Byte) From {tipo}
        If dados.Length < 128 Then
            campo.Add(CByte(dados.Length))
        Else
            campo.AddRange({CByte(&H82), CByte(dados.Length >> 8), CByte(dados.Length And &HFF)})
        End If
        campo.AddRange(dados)
        Return campo.ToArray
    End Function

    Private Function Pedidosnmp(ByVal oid As String) As Byte()
        ' A leading dot is allowed: ".1.3.6.1" parses to {1, 3, 6, 1}.
        Dim nos() As Long = oid.Trim.TrimStart("."c).Split("."c).Select(Function(n) Long.Parse(n)).ToArray
        ' The first two arcs are packed into one byte as 40*a+b, so 1.3 gives 43.
        Dim oidber As New List(Of Byte) From {CByte(nos(0) * 40 + nos(1))}
        For i = 2 To nos.Length - 1
            ' Each later arc is written in base 128, with the high bit set on every byte except
            ' the last. For example, 300 becomes 0x82 0x2C.
            Dim grupo As New List(Of Byte) From {CByte(nos(i) And &H7F)}
            Dim resto As Long = nos(i) >> 7
            While resto > 0
                grupo.Insert(0, CByte((resto And &H7F) Or &H80))
                resto >>= 7
            End While
            oidber.AddRange(grupo)
        Next
        ' The varbind is a SEQUENCE of the OID and a NULL value, as a GET request requires.
        Dim varbind() As Byte = Ber(&H30, Ber(&H6, oidber).Concat(New Byte() {&H5, 0}))
        ' GetRequest PDU (0xA0) with request-id 1, error-status 0, error-index 0, then the varbind
        ' list.
        Dim pdu() As Byte = Ber(&HA0, New Byte() {&H2, 1, 1, &H2, 1, 0, &H2, 1, 0}.Concat(Ber(&H30, varbind)))
        ' The outer message is version 0 (SNMP v1), then the community, then the PDU.
        Return Ber(&H30, New Byte() {&H2, 1, 0}.Concat(Ber(&H4, Text.Encoding.ASCII.GetBytes("public"))).Concat(pdu))
    End Function

    ' Lê o cabeçalho do campo em pos, deixa pos no seu conteúdo e devolve o tamanho.
    Private Function Campo(ByVal r() As Byte, ByRef pos As Integer, ByRef tipo As Byte) As Integer
        ' In the long form, the low seven bits of the length byte count the big-endian length
        ' bytes that follow.
        tipo = r(pos)
        Dim tam As Integer = r(pos + 1)
        pos += 2
        If tam > 127 Then
            Dim bytes As Integer = tam And &H7F
            tam = 0
            For i = 1 To bytes
                tam = (tam << 8) Or r(pos)
                pos += 1
            Next
        End If
        Return tam
    End Function

    ' Passa por cima do campo inteiro em pos.
    Private Sub Pula(ByVal r() As Byte, ByRef pos As Integer)
        Dim tipo As Byte
        Dim tam As Integer = Campo(r, pos, tipo)
        pos += tam
    End Sub

    ''' <summary>
    ''' Campo steps into constructed fields while Pula skips whole fields, walking the fixed layout
    ''' of a v1 GetResponse down to the single value.
    ''' </summary>
    Private Function Respostasnmp(ByVal r() As Byte) As String
        Dim pos As Integer = 0
        Dim tipo As Byte
        Campo(r, pos, tipo)                 ' mensagem
        Pula(r, pos)                        ' versão
        Pula(r, pos)                        ' comunidade
        Campo(r, pos, tipo)                 ' GetResponse
        Pula(r, pos)                        ' request-id
        Dim tam As Integer = Campo(r, pos, tipo)
        ' Only the last byte of error-status is checked; any nonzero status means the device
        ' refused the OID.
        If r(pos + tam - 1) <> 0 Then Return "ND" ' error-status, ex.: noSuchName
        pos += tam
        Pula(r, pos)                        ' error-index
        Campo(r, pos, tipo)                 ' lista de varbinds
        Campo(r, pos, tipo)                 ' varbind
        Pula(r, pos)                        ' OID
        tam = Campo(r, pos, tipo)
        Select Case tipo
            Case &H4 ' OCTET STRING
                Return Text.Encoding.UTF8.GetString(r, pos, tam)
            Case &H2, &H41, &H42, &H43, &H46 ' INTEGER, Counter32, Gauge32, TimeTicks, Counter64
                ' A signed INTEGER with its high bit set starts from -1 to sign-extend, so bytes
                ' FF FE give -1 then -2. The unsigned counter types start from 0.
                Dim valor As Long = If(tipo = &H2 AndAlso tam > 0 AndAlso r(pos) >= &H80, -1, 0)
                For i = 0 To tam - 1
                    valor = (valor << 8) Or r(pos + i)
                Next
                Return valor.ToString
            Case Else
                ' Any other type, such as a NULL exception value, returns the same "ND" as no
                ' reply.
                Return "ND"
        End Select
    End Function

End Module
