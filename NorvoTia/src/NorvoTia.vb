Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Timers
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

''' <summary>
''' A Windows service that keeps the DorreVik executable in its own folder up to date. It compares
''' the file version of that executable with a version string fetched over HTTP. When the remote
''' version is newer, it stops the DorreVik service, moves the old executable aside as a backup,
''' downloads a replacement and starts the service again.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class NorvoTia
    Inherits ServiceBase


#Region " Variables "
    ''' <summary>
    ''' OnStart overwrites this with GERAL/DEBUG from Config.ini, defaulting to "0". logdebug
    ''' compares it numerically with 1, so only a value that converts to 1 turns on file logging.
    ''' </summary>
    Public Mododebug As String = "0" 'Diagnostica do sistema 1 para ligado 0 para desligado'

    ''' <summary>
    ''' The constructor registers this event source under EvtLogName if it is missing.
    ''' InitializeComponent also uses EvtLogName as the ServiceName.
    ''' </summary>
    Public Const EvtLogSource As String = "VELTAREN"
    Public Const EvtLogName As String = "NorvoTia"

    ''' <summary>
    ''' OnStart wires Elapsed to verificaupdates and sets the interval, so this timer does nothing
    ''' until OnStart runs.
    ''' </summary>
    Public updtimer As New Timer

    Private tipocripto As New cripto

    ''' <summary>
    ''' "ND" marks an unset value in all three proxy fields. lerproxy fills them, and GetPage and
    ''' verificaupdates read them. endproxy holds "ip:port" once both parts are known.
    ''' </summary>
    Public endproxy As String = "ND"
    Public userproxy As String = "ND"
    Public passproxy As String = "ND"
#End Region

#Region " Windows Designer "
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
        ' The event source is created before EventLog1.Source is assigned, so the source exists by
        ' the time the component refers to it.
        If Not EventLog.SourceExists(EvtLogSource) Then EventLog.CreateEventSource(EvtLogSource, EvtLogName)
        EventLog1.Source = EvtLogSource
    End Sub


    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
#End Region

#Region "INICIA CONFIGURAÇÃO"

    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" Alias "GetPrivateProfileString" ( _
        ByVal lpAppName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As StringBuilder, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer

    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileString" ( _
        ByVal lpAppName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, _
        ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Appends one line to log\U&lt;day&gt;-&lt;month&gt;-&lt;year&gt;.txt in the service folder,
    ''' with no zero padding, so day 5 of month 3 gives "U5-3-…". Unlike logdebug it neither creates
    ''' the folder nor catches exceptions, so it relies on OnStart having created log\.
    ''' </summary>
    Sub logerro(ByVal titulo As String, ByVal msg As String)
        Dim file As String = DateTime.Now.Day & "-" & DateTime.Now.Month & "-" & DateTime.Now.Year & ".txt"
        Dim datahora As String = DateTime.Now.Date & " - " & DateTime.Now.Hour & ":" & DateTime.Now.Minute
        Dim arquivo As String = diratual() & "log\" & "U" & file
        Dim writer As StreamWriter = New StreamWriter(arquivo, True)
        writer.WriteLine(datahora & " - " & titulo & " - " & msg)
        writer.Close()

    End Sub

    ''' <summary>
    ''' Trims any trailing separator and adds exactly one, so callers can append file names
    ''' directly.
    ''' </summary>
    Function diratual() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Returns as soon as Stop is requested and does not wait for the Stopped state, which is why
    ''' verificaupdates sleeps afterwards. A missing service counts as success only when the
    ''' exception text matches this exact Portuguese message, so the outcome depends on the system's
    ''' message language.
    ''' </summary>
    Function paraservico() As Boolean
        Try
            Dim servicecontroller As New ServiceController("DorreVik")
            If servicecontroller.Status = ServiceControllerStatus.Running Then
                servicecontroller.Stop()
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            logdebug("SERVICO CONTADOR", ex.Message)
            If ex.Message.ToUpper().Contains("SERVIÇO DORREVIK NÃO FOI ENCONTRADO NO COMPUTADOR") Then
                Return True
            Else
                Return False
            End If

        End Try

    End Function

    ''' <summary>
    ''' Start throws if the service is already running. That case returns False unless the message
    ''' matches the Portuguese "not found" text, which is treated as success.
    ''' </summary>
    Function iniciaservico() As Boolean
        Try
            Dim servicecontroller As New ServiceController("DorreVik")
            servicecontroller.Start()
            logdebug("INICIA CONTADOR", "INICIALIZANDO DORREVIK")
            Return True
        Catch ex As Exception
            logdebug("ERRO INICIA CONTADOR", ex.Message)
            If ex.Message.ToUpper().Contains("SERVIÇO DORREVIK NÃO FOI ENCONTRADO NO COMPUTADOR") Then
                Return True
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' The 500-character buffer truncates longer values. An empty result returns default_value, so
    ''' a key that exists with a blank value reads the same as a missing key. For example,
    ''' "USUARIO=" comes back as "ND".
    ''' </summary>
    Function lerini(ByVal file_name As String, ByVal section_name As String, ByVal key_name As String, ByVal default_value As String) As String
        Try

            Dim SB As New StringBuilder(500)

            GetPrivateProfileString(section_name, key_name, default_value, SB, 500, file_name)

            If SB.ToString = "" Then
                Return default_value
            Else
                Return SB.ToString
            End If
        Catch ex As Exception
            Return default_value
        End Try
    End Function

    Sub Infoconsole(ByVal msg As String)
        Console.WriteLine(msg)
    End Sub


    ''' <summary>
    ''' Every message is echoed to the console. The file log\DEBUG - d-m-yyyy.txt is written only in
    ''' debug mode, and the log folder is created on demand. Any failure is printed rather than
    ''' rethrown, so logging never interrupts the caller.
    ''' </summary>
    Sub logdebug(ByVal titulo As String, ByVal msg As String)
        Try

            Infoconsole(titulo & " - " & msg)

            If Mododebug = 1 Then
                If Not System.IO.Directory.Exists(diratual() & "log") Then
                    System.IO.Directory.CreateDirectory(diratual() & "log")
                End If


                Dim file As String = DateTime.Now.Day & "-" & DateTime.Now.Month & "-" & DateTime.Now.Year & ".txt"
                Dim datahora As String = DateTime.Now.Date & " - " & DateTime.Now.Hour & ":" & DateTime.Now.Minute
                Dim arquivo As String = diratual() & "log\" & "DEBUG - " & file
                Dim writer As StreamWriter = New StreamWriter(arquivo, True)
                writer.WriteLine(datahora & " - " & titulo & " - " & msg)
                writer.Close()

            End If
        Catch ex As Exception
            Console.WriteLine("LOGDEBUG - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' With senha True the value passes through cripto.Encrypt, which is the counterpart of the
    ''' Decrypt calls in lerproxy. Write errors are logged and swallowed.
    ''' </summary>
    Sub gravaArquivoini(ByVal nomearquivo As String, ByVal chave As String, ByVal titulo As String, ByVal txt As String, ByVal senha As Boolean)
        Try

            Dim arqinit As String = diratual() & nomearquivo
            If senha = True Then
                Dim txtcript As String = tipocripto.Encrypt(txt)
                WritePrivateProfileString(chave, titulo, txtcript, arqinit)
            Else
                WritePrivateProfileString(chave, titulo, txt, arqinit)
            End If
        Catch ex As Exception
            logdebug("GRAVA INI", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the [PROXY] section of Config.ini. If the file is absent, all three fields keep their
    ''' previous values, "ND" on first run.
    ''' </summary>
    Public Sub lerproxy()
        Dim config As String = "Config.ini"
        Try

            If System.IO.File.Exists(diratual() & config) Then
                logdebug("PROXY", "CARREGANDO DADOS DE PROXY")

                Dim ipproxy As String = lerini(diratual() & config, "PROXY", "IP", "ND")
                Dim portaproxy As String = lerini(diratual() & config, "PROXY", "PORTA", "ND")

                userproxy = lerini(diratual() & config, "PROXY", "USUARIO", "ND")
                passproxy = lerini(diratual() & config, "PROXY", "SENHA", "ND")

                logdebug("PROXY", "INFO PROXY: " & ipproxy & ":" & portaproxy)

                ' USUARIO and SENHA are stored encrypted, so they are decrypted only when actually
                ' present. A result of "ERRO" from Decrypt is treated as corruption below.
                If userproxy <> "ND" Then
                    userproxy = tipocripto.Decrypt(userproxy)
                End If
                If passproxy <> "ND" Then
                    passproxy = tipocripto.Decrypt(passproxy)
                End If

                ' Or evaluates both sides, and a failure in either credential resets both, so a
                ' half-valid pair is never used.
                If userproxy = "ERRO" Or passproxy = "ERRO" Then
                    logdebug("PROXY", "O ARQUIVO DE CONFIGURAÇÃO DO PROXY APARENTA ESTAR CORROMPIDO, ELE SERÁ APAGADO, FAVOR, RECRIA-LO!")
                    userproxy = "ND"
                    passproxy = "ND"
                    Try

                        ' Writing empty strings means the next lerini returns its "ND" default, so
                        ' later starts behave as if no credentials were configured.
                        gravaArquivoini(config, "PROXY", "USUARIO", "", False)
                        gravaArquivoini(config, "PROXY", "SENHA", "", False)

                    Catch ex As Exception
                        logdebug("PROXY", "ARQUIVO DE PROXY NÃO PODE SER ALTERADO!")
                    End Try
                End If
                If ipproxy = "ND" Or portaproxy = "ND" Then
                    endproxy = "ND"
                Else
                    endproxy = ipproxy & ":" & portaproxy

                End If

            End If

        Catch ex As Exception
            logdebug("PROXY ERRO", ex.Message)
        End Try
    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        ' Debug mode is loaded before the first logdebug so that file logging follows the setting
        ' from the start. The log folder is then ensured so logerro can write.
        Mododebug = lerini(diratual() & "Config.ini", "GERAL", "DEBUG", "0")
        logdebug("SERVIÇO UPDATE", "INICIANDO MÓDULO DE ATUALIZAÇÃO AUTOMATICA")

        If Not System.IO.Directory.Exists(diratual() & "log") Then
            System.IO.Directory.CreateDirectory(diratual() & "log")
        End If
        lerproxy()

        Try
            'voltar a cada 2H'
            AddHandler updtimer.Elapsed, AddressOf verificaupdates
            ' 7,200,000 ms is 2 hours.
            updtimer.Interval = 7200000 ' 2h'
            updtimer.Start()

            logdebug("SERVIÇO UPDATE", "MÓDULO DE ATUALIZAÇÃO AUTOMATICA CARREGADO, PROXIMA VERIFICAÇÃO EM 2H")
        Catch ex As Exception
            logdebug("SERVIÇO UPDATE", "ERRO " & ex.Message)
        End Try
        ' Runs the first check at once rather than after the first tick. It runs synchronously, so
        ' the version request completes before OnStart returns.
        verificaupdates()
    End Sub

    ''' <summary>
    ''' Returns the response body, or "ERRO" on any exception, a value that callers test for.
    ''' Without a configured endproxy, a WebProxy with no address is used and only its credentials
    ''' are set. Otherwise requests go through endproxy, bypassing it for local addresses.
    ''' Credentials are the process defaults unless both user and password are known.
    ''' </summary>
    Public Function GetPage(ByVal pageUrl As String) As String
        Try

            Dim wbp As New WebProxy
            wbp.BypassProxyOnLocal = True

            If endproxy = "ND" Or endproxy = "" Then
                If userproxy = "ND" Or passproxy = "ND" Then
                    wbp.Credentials = CredentialCache.DefaultCredentials
                Else
                    wbp.Credentials = New NetworkCredential(userproxy, passproxy)
                End If
            Else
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

            ' 9000 ms limit for the request.
            objrequest.Timeout = 9000
            Dim objResponse As HttpWebResponse = DirectCast(objrequest.GetResponse(), System.Net.HttpWebResponse)
            Using objReader As StreamReader = New StreamReader(objResponse.GetResponseStream())
                html = objReader.ReadToEnd()
            End Using
            logdebug("GETPAGE", html)
            objResponse.Close()
            ' Decoded space entities are turned into spaces first, then every remaining "&"
            ' becomes "E". For example, "a&#32;&b" becomes "a Eb".
            html = Replace(html, "&#032;", " ")
            html = Replace(html, "&#32;", " ")
            html = Replace(html, "&", "E")
            Return html
        Catch ex As Exception
            logdebug("GETPAGE", "ERRO " & ex.Message)
            Return "ERRO"
        End Try
    End Function

    Sub verificaupdates()
        Try
            logdebug("UPDATE", "INICIANDO VERIFICAÇÃO POR ATUALIZAÇÕES")
            Dim verchk As String
            If File.Exists(diratual() & "DorreVik.exe") Then
                verchk = GetFileVersionInfo(diratual() & "DorreVik.exe").ToString()

            Else
                verchk = "0.0.0.0"
            End If

            Dim verweb As String = GetPage("http://www.updates.example/newcontador/update.php?tipo=newcontador")

            ' The response must be a bare version string. Anything else makes New Version throw,
            ' and that is caught below and written through logerro.
            If verweb = "" Or verweb = "ND" Or verweb = "ERRO" Then
                logdebug("VERUPD", "ERRO AO RETORNAR DADOS: " & verweb)
            Else

                If New Version(verweb) > New Version(verchk) Then
                    logdebug("UPDATE", "INICIANDO ATUALIZAÇÃO, HÁ VERSÕES RECENTES")
                    If paraservico() = True Then
                        logdebug("UPDATE", "FORÇANDO A PARADA DO SERVIÇO DORREVIK!")
                        ' Gives the service time to stop and release the executable before it is
                        ' moved.
                        Threading.Thread.Sleep(5000)
                        If File.Exists(diratual() & "DorreVik.exe") Then
                            ' The move overwrites any earlier .bkp, so only one backup is kept.
                            My.Computer.FileSystem.MoveFile(diratual() & "DorreVik.exe", diratual() & "DorreVik.bkp", True)
                        End If

                        Threading.Thread.Sleep(1000)

                        Dim myUri As New Uri("http://www.updates.example/newcontador/DorreVik.zip")
                        Dim myWebClient As New WebClient

                        ' Same proxy choice as GetPage, except that only "ND", not an empty
                        ' string, selects the addressless proxy.
                        Dim wbp As New WebProxy

                        wbp.BypassProxyOnLocal = True
                        If endproxy = "ND" Then
                            If userproxy = "ND" Or passproxy = "ND" Then
                                wbp.Credentials = CredentialCache.DefaultCredentials
                            Else
                                wbp.Credentials = New NetworkCredential(userproxy, passproxy)
                            End If
                        Else
                            wbp = New WebProxy(endproxy, True)
                            If userproxy = "ND" Or passproxy = "ND" Then
                                wbp.Credentials = CredentialCache.DefaultCredentials
                            Else
                                wbp.Credentials = New NetworkCredential(userproxy, passproxy)
                            End If
                        End If

                        myWebClient.Proxy = wbp
                        ' The download runs asynchronously, so this method continues and returns
                        ' before the file is written. The messages that follow are logged before
                        ' the download finishes.
                        myWebClient.DownloadFileAsync(myUri, diratual() & "DorreVik.exe")
                        logdebug("UPDATE", "ATUALIZADO DORREVIK PARA VERSÃO " & verweb)

                        AddHandler myWebClient.DownloadFileCompleted, Sub(s As Object, e As AsyncCompletedEventArgs)
                                                                          ' And evaluates both operands. The backup is
                                                                          ' restored only when the download failed and a
                                                                          ' backup exists.
                                                                          If e.Error IsNot Nothing And File.Exists(diratual() & "DorreVik.bkp") Then
                                                                              logdebug("UPDATE", "ERRO NO DOWNLOAD, RESTAURANDO DORREVIK: " & e.Error.Message)
                                                                              My.Computer.FileSystem.MoveFile(diratual() & "DorreVik.bkp", diratual() & "DorreVik.exe", True)
                                                                          End If
                                                                          ' The service is started after every completion,
                                                                          ' successful or not.
                                                                          iniciaservico()
                                                                      End Sub
                        logdebug("UPDATE", "FORCANDO INICIALIZAÇÃO DO SERVIÇO DORREVIK " & verweb)
                    End If
                Else
                    logdebug("UPDATE", "VERSÃO ATUAL DE DORREVIK É MAIS RECENTE!")
                End If
            End If

        Catch ex As Exception
            logerro("Verifica Update", ex.Message)
        End Try


    End Sub
    Private Function GetFileVersionInfo(ByVal filename As String)
        If Not File.Exists(filename) Then
            Return "0.0.0.0"
        Else
            Try
                Return Version.Parse(FileVersionInfo.GetVersionInfo(filename).FileVersion)
            Catch ex As Exception
                Return "0.0.0.0"
            End Try
        End If
    End Function

    ''' <summary>
    ''' Nothing is stopped here; the timer and any pending download are left as they are.
    ''' </summary>
    Protected Overrides Sub OnStop()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()

        Dim ServiceToRun As New NorvoTia

        ' When run from a console, OnStart is called directly and the process waits for a key, so
        ' Infoconsole output is visible. Otherwise the service control manager drives it through
        ' Run.
        If Environment.UserInteractive = True Then
            'Debug at the console.
            ServiceToRun.OnStart(Nothing)
            System.Console.WriteLine("")
            System.Console.WriteLine("")
            System.Console.WriteLine("")
            System.Console.WriteLine("")
            System.Console.WriteLine("Press any key to stop the service")
            System.Console.Read()
            ServiceToRun.OnStop()
        Else
            ' Run as standard service.
            Run(ServiceToRun)
        End If
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ServiceName = NorvoTia.EvtLogName
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

End Class
