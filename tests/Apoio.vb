Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the counter server stand-in, in this process on a loopback port, and
''' Config.ini in the test folder, which is diratual() for the services' code loaded here.
''' </summary>
Public Module Apoio

    Public Const Porta As Integer = 18085
    Public ReadOnly Pasta As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Dados As String = Path.Combine(Pasta, "dados")
    Private servidor As Net.HttpListener

    Public Function ConfigIni(ByVal geral As String, Optional ByVal proxy As String = "") As String
        Return "[GERAL]" & vbCrLf & geral & vbCrLf & "[PROXY]" & vbCrLf & "IP=127.0.0.1" & vbCrLf & "PORTA=" & Porta & vbCrLf & proxy
    End Function

    ''' <summary>Writes Config.ini and loads it as DorreVik's OnStart does; empties the server's record.</summary>
    Public Sub Prepara(ByVal monitoramento As String)
        If servidor Is Nothing Then servidor = Global.Servidor.Servidor.Iniciar(Porta, Dados)
        Directory.CreateDirectory(Path.Combine(Dados, "downloads"))
        File.WriteAllText(Path.Combine(Pasta, "Config.ini"), ConfigIni("MONITORAMENTO=" & monitoramento))
        File.Delete(Path.Combine(Dados, "leituras.txt"))
        DorreVik.proxy.Lerproxy()
        DorreVik.leitura.populaips()
        DorreVik.geral.nomedopc()
    End Sub

    ''' <summary>The readings that the server stand-in received.</summary>
    Public Function Leituras() As String()
        Dim arquivo As String = Path.Combine(Dados, "leituras.txt")
        Return If(File.Exists(arquivo), File.ReadAllLines(arquivo), New String() {})
    End Function

    ''' <summary>
    ''' Starts a service by mono-service in a folder of its own with the given Config.ini, waits for
    ''' the line <paramref name="ate"/> on its output, stops it with SIGTERM and returns its log.
    ''' </summary>
    Public Function Inicia(ByVal exe As String, ByVal config As String, ByVal ate As String) As String
        Prepara("")
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        For Each arquivo In {"DorreVik.exe", "UpdateContador.exe", "Usb.dll", "ImpressorasUsb.txt", "libKernel32.so"}
            File.Copy(Path.Combine(Pasta, arquivo), Path.Combine(dir, arquivo))
        Next
        File.WriteAllText(Path.Combine(dir, "Config.ini"), config)
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:servico.lock " & exe)
        info.WorkingDirectory = dir
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim servico As Process = Process.Start(info)
        Task.Delay(60000).ContinueWith(Sub(t) If Not servico.HasExited Then servico.Kill())
        Dim linha As String = ""
        While linha IsNot Nothing AndAlso Not linha.Contains(ate)
            linha = servico.StandardOutput.ReadLine()
        End While
        Process.Start("kill", "-TERM " & servico.Id).WaitForExit()
        Assert.True(servico.WaitForExit(10000), "the service did not stop on SIGTERM")
        Dim log As String = Path.Combine(dir, "log", "DEBUG - " & Now.Day & "-" & Now.Month & "-" & Now.Year & ".txt")
        Return File.ReadAllText(log) & vbLf & "Config.ini:" & vbLf & File.ReadAllText(Path.Combine(dir, "Config.ini"))
    End Function

End Module
