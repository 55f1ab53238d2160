Imports System.ServiceProcess
Imports Zebra.Printing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class DorreVik
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Event log source and log name, both set to the service name.
    ''' </summary>
    Public Const EvtLogSource As String = "DorreVik"
    Public Const EvtLogName As String = "DorreVik"

    ''' <summary>
    ''' Five timers share this instance. Tmonitor repeats every 3 hours. verservico repeats every 4
    ''' hours and is paused by Downupdatecontador while a download runs. leiturainicial and pegarede
    ''' each fire only once: one stops itself in its handler, the other has AutoReset off.
    ''' leituranahora resets its own Interval on every tick to reach the configured daily time.
    ''' </summary>
    Dim Tmonitor As New Timers.Timer
    Dim verservico As New Timers.Timer
    Dim leiturainicial As New Timers.Timer
    Dim pegarede As New Timers.Timer
    Dim leituranahora As New Timers.Timer


    ''' <summary>
    ''' The only setup here is InitializeComponent, which sets ServiceName; all runtime state is
    ''' built in OnStart.
    ''' </summary>
    Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Order matters here. Settings, proxy data and the monitored IP list are loaded before
    ''' Ipsantigos, because the migration compares old IPs against leitura.ips. All timer handlers
    ''' are wired before any timer starts. Config.ini is read from fnc.diratual, and the defaults
    ''' passed to lerini are what apply when a key is absent.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)


        ' Taken from the assembly version; listamaqusb later sends this text as the versao field
        ' of every USB report.
        fnc.versaoatual = My.Application.Info.Version.ToString

        fnc.Logdebug("INFO", "VERSAO ATUAL: " + fnc.versaoatual)
        ' The default "0" passed to lerini means a Config.ini without a DEBUG key leaves debug
        ' mode off.
        fnc.Mododebug = geral.lerini(fnc.diratual + "Config.ini", "GERAL", "DEBUG", "0")
        If fnc.Mododebug = 0 Then
            fnc.Logdebug("DEBUG", "MODO DEBUG DESATIVADO!")
        Else
            fnc.Logdebug("DEBUG", "MODO DEBUG ATIVADO!")
        End If

        ' Only the exact text V1 counts as enabled; the default "0" or any other value takes the
        ' disabled branch.
        fnc.protocolohttp = geral.lerini(fnc.diratual + "Config.ini", "GERAL", "HTTP", "0")

        If fnc.protocolohttp = "V1" Then
            fnc.Logdebug("DEBUG", "PROTOCOLO V1 ATIVADO!")
        Else
            fnc.Logdebug("DEBUG", "PROTOCOLO V1 DESATIVADO!")
        End If

        ' Expected as HH:mm. Fncleituranahora appends ":00" to it and prefixes today's date, so
        ' "23:50" becomes today at 23:50:00.
        fnc.horaleituranahora = geral.lerini(fnc.diratual + "Config.ini", "GERAL", "LEITURA", "23:50")

        fnc.Logdebug("INFO", "LEITURA NA HORA CONFIGURADA PARA: " + fnc.horaleituranahora)

        proxy.Lerproxy()

        fnc.Logdebug("INFO", "DADOS DE PROXY VERIFICADOS")



        ' populaips must run before Ipsantigos, which reads leitura.ips to decide which legacy
        ' addresses are new.
        leitura.populaips()

        fnc.Logdebug("INFO", "CARREGANDO IPS CONFIGURADOS PARA MONITORAR!")

        Ipsantigos()

        geral.nomedopc()

        ' AutoReset keeps its default of True, so Monitoramento fires every interval until OnStop
        ' stops this timer.
        AddHandler Tmonitor.Elapsed, New Timers.ElapsedEventHandler(AddressOf Monitoramento)
        Tmonitor.Interval = 10800000 ' 3 horas
        fnc.Logdebug("TIMER MONITORAMENTO", TimeSpan.FromMilliseconds(Tmonitor.Interval).TotalHours & " HORAS")


        AddHandler verservico.Elapsed, New Timers.ElapsedEventHandler(AddressOf Verificaupdates)
        verservico.Interval = 14400000 ' 4 horas
        fnc.Logdebug("TIMER UPDATE", TimeSpan.FromMilliseconds(verservico.Interval).TotalHours & " HORAS")

        AddHandler pegarede.Elapsed, New Timers.ElapsedEventHandler(AddressOf varrermaquinassoumavez)
        ' The logged value is in hours, so this 60,000 ms interval appears as about 0.0167 (60000
        ' / 3600000).
        pegarede.Interval = 60000 ' 1 minuto, só uma vez
        pegarede.AutoReset = False
        fnc.Logdebug("TIMER VARREDURA IMPRESSORAS", TimeSpan.FromMilliseconds(pegarede.Interval).TotalHours & " HORAS")

        AddHandler leiturainicial.Elapsed, New Timers.ElapsedEventHandler(AddressOf Fazleiturainicial)
        ' Fazleiturainicial stops this timer on its first tick. The first full read therefore
        ' happens about 6 seconds after start, and later reads come from the 3-hour Tmonitor
        ' cycle.
        leiturainicial.Interval = 6000 ' 6 segundos

        AddHandler leituranahora.Elapsed, New Timers.ElapsedEventHandler(AddressOf Fncleituranahora)
        ' This short first interval only triggers the first scheduling pass; Fncleituranahora then
        ' replaces Interval with the real wait until the configured time.
        leituranahora.Interval = 3000 '3 segundos
        leituranahora.Start()
        fnc.Logdebug("INFO", "VERIFICANDO TEMPO PARA LEITURA PROGRAMADA")

        Tmonitor.Start()
        fnc.Logdebug("INFO", "INICIADO TIMER DE MONITORAMENTO")

        verservico.Start()
        fnc.Logdebug("INFO", "INICIADO TIMER DE UPDATES")

        leiturainicial.Start()
        fnc.Logdebug("INFO", "INICIANDO LEITURA PRINCIPAL")

        ' The INI text is converted by Visual Basic rules: "0" gives False, while any other number
        ' or "True" gives True, which starts the one-time network scan.
        Dim varredura As Boolean = geral.lerini(fnc.diratual + "Config.ini", "BUSCA", "SCAN", "0")

        If varredura = True Then
            fnc.Logdebug("INFO", "VARREDURA AUTOMATICA ESTA ATIVADA!")

            pegarede.Start()
        Else
            fnc.Logdebug("INFO", "VARREDURA AUTOMATICA ESTA DESATIVADA!")
        End If
    End Sub

    ''' <summary>
    ''' Builds today's target moment from horaleituranahora. If that moment has already passed, it
    ''' runs a network and USB read now and reschedules for the same time tomorrow; otherwise it
    ''' waits exactly until the target. Example: target 23:50 and now 10:00 gives a wait of 13h50m,
    ''' which is 49,800,000 ms. When that tick fires at 23:50, the difference is slightly negative,
    ''' so the read runs and the next wait is about 24 hours. A service started at 23:55 reads 3
    ''' seconds after start.
    ''' </summary>
    Public Sub Fncleituranahora()
        Try
            ' Stopped first so that a tick cannot fire again while the read or the interval change
            ' is in progress; every branch below restarts it.
            leituranahora.Stop()
            ' The date is turned into text in the current culture and parsed back by CDate in that
            ' same culture, with the configured hours and minutes appended.
            Dim horaleitura As Date = CDate(Date.Now().Date & " " & fnc.horaleituranahora & ":00")
            Dim diffResult As TimeSpan = horaleitura - DateTime.Now

            If diffResult < New TimeSpan(0) Then
                fnc.Logdebug("INFO:", "EFETUANDO LEITURA PROGRAMADA DAS 23:45...")
                fnc.Logdebug("INFO:", "LIMPANDO LISTA DE IPS")
                fnc.ipslidos = ""
                fnc.Logdebug("INFO:", "BUSCANDO IPS EM REDE")
                leitura.Lerips()
                fnc.Logdebug("INFO:", "BUSCANDO MAQUINAS USB")
                listamaqusb()
                fnc.Logdebug("INFO:", "LEITURA NA HORA OK, AGUARDANDO A DO DIA SEGUINTE!")
                ' Measured from the end of the read, so the time the read took is subtracted from
                ' the next day's wait.
                leituranahora.Interval = (horaleitura.AddDays(1) - DateTime.Now).TotalMilliseconds
                leituranahora.Start()
            Else
                leituranahora.Interval = diffResult.TotalMilliseconds
                leituranahora.Start()
                fnc.Logdebug("LEITURA NA HORA", "AGUARDAR: " & diffResult.TotalHours & " HORAS")
            End If
        Catch ex As Exception
            ' On an error the timer restarts with whatever Interval it last had, which after the
            ' first run is the previous wait.
            fnc.Logdebug("ERRO LEITURA NA HORA", ex.Message)
            leituranahora.Start()
        End Try
    End Sub


    ''' <summary>
    ''' Runs on each 4-hour tick. MTSconfig runs first, and this check continues only when it
    ''' returns True. UpdateContador.exe is then compared with the version reported by the server. A
    ''' newer server version stops the NorvoTia service before the download; a missing file is
    ''' downloaded without stopping anything. Downupdatecontador restarts verservico and the
    ''' NorvoTia service itself.
    ''' </summary>
    Public Sub Verificaupdates()
        fnc.Logdebug("ATUALIZAÇÃO", "INICIANDO VERIFICAÇÃO!")
        Dim Proximaversao As String
        If MTSconfig() Then

            Try

                fnc.Logdebug("UPDATE CONTADOR", "INICIANDO VERIFICAÇÃO!")
                If IO.File.Exists(fnc.diratual & "UpdateContador.exe") Then
                    Dim Versão As String = GetFileVersionInfo(fnc.diratual & "UpdateContador.exe").ToString
                    fnc.Logdebug("UPDATE CONTADOR", "VERSAO ATUAL: " + Versão)
                    Proximaversao = fnc.GetPage("http://www.printcounter.example/newcontador/update.php?tipo=NEWContadorUpdate", False)
                    ' The check on "ERRO" is case-insensitive and matches anywhere in the reply;
                    ' an empty reply also ends the check without updating.
                    If Proximaversao.ToUpper.Contains("ERRO") Or Proximaversao = "" Then
                        fnc.Logdebug("UPDATE CONTADOR", "ERRO AO BUSCAR VERSÃO NOVA: " & Proximaversao)
                        Exit Sub
                    End If

                    If New Version(Proximaversao) > New Version(Versão) Then
                        fnc.Logdebug("UPDATE CONTADOR", "SERÁ ATUALIZADO, HÁ VERSÃO MAIS RECENTE!")
                        ' paraservico returns True both after stopping the service and when it was
                        ' not running. It returns False only on an exception, and in that case
                        ' nothing is downloaded.
                        If paraservico() Then
                            ' ServiceController.Stop only requests the stop and returns. The pause
                            ' gives the NorvoTia service time to release UpdateContador.exe before
                            ' it is moved.
                            Threading.Thread.Sleep(1500)
                            Downupdatecontador()
                        End If
                    Else
                        fnc.Logdebug("UPDATE CONTADOR", "NÃO É NECESSÁRIO ATUALIZAR!")
                    End If
                Else
                    fnc.Logdebug("UPDATE CONTADOR", "NÃO EXISTE, INICIANDO DOWNLOAD!")
                    Downupdatecontador()
                End If
            Catch ex As Exception
                fnc.Logdebug("UPDATE", "ERRO AO ATUALIZAR UPDATE: " + ex.Message)
                verservico.Start()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True whether or not a stop was needed, so callers can go ahead. False means the
    ''' controller could not be queried or stopped.
    ''' </summary>
    Public Function paraservico() As Boolean
        Try
            Dim servicoupdate As New ServiceController("NorvoTia")

            If servicoupdate.Status = ServiceProcess.ServiceControllerStatus.Running Then
                servicoupdate.Stop()
                fnc.Logdebug("PARA SERVICO", "SERVICO DE UPDATE PARADO!")

                Return True

            Else
                Return True
            End If

        Catch ex As Exception

            fnc.Logdebug("PARAR SERVIÇO UPDATECONTADOR", ex.Message)
            ' The match is on the localized text of the "service not found" error, and it only
            ' changes the logged message; the result is False either way.
            If ex.Message.ToUpper.Contains("ENCONTRADO NO COMPUTADOR") Then
                fnc.Logdebug("PARA SERVICO", "O SERVIÇO DE ATUALIZAÇÃO NÃO FOI ENCONTRADO!")
            End If

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when it actually issued Start. It returns False when the service is
    ''' already running or on any error, and the shown callers ignore the result.
    ''' </summary>
    Public Function iniciaservico() As Boolean

        Try
            Dim servicoupdate As New ServiceController("NorvoTia")

            If servicoupdate.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                servicoupdate.Start()
                fnc.Logdebug("INICIA SERVICO", "SERVICO DE UPDATE INICIADO!")

                Return True

            Else
                Return False
            End If

        Catch ex As Exception

            If ex.Message.ToUpper.Contains("ENCONTRADO NO COMPUTADOR") Then
                fnc.Logdebug("INICIA SERVICO", "O SERVIÇO DE ATUALIZAÇÃO NÃO FOI ENCONTRADO!")
            End If

            Return False

        End Try

    End Function


    Public Sub Ipsantigos()

        Dim arquivo = fnc.diratual & "ips.ini"
        Dim cpybkp = fnc.diratual & "ips.bkp"
        Dim ipserro As String = ""
        Dim ip As String

        If IO.File.Exists(arquivo) Then
            fnc.Logdebug("INFO", "VARRENDO CONFIGURAÇÃO ANTIGA DE IPS E MIGRANDO PARA NOVA")
            Try

                Dim reader As New IO.StreamReader(arquivo)

                While reader.EndOfStream <> True
                    ip = reader.ReadLine

                    ' An empty list or ND means nothing is configured, so every legacy line is
                    ' treated as new.
                    If leitura.ips = "" Or leitura.ips = "ND" Then
                        geral.gravaArquivoini("Maquinas.ini", ip, "MODELO", "ND", False)
                        geral.gravaArquivoini("Maquinas.ini", ip, "SERIE", "ND", False)
                        If ipserro = "" Then
                            ipserro = ip
                        Else
                            ipserro = ipserro & "," & ip
                        End If
                    Else
                        If ("," & leitura.ips & ",").Contains("," & ip & ",") <> True Then

                            geral.gravaArquivoini("Maquinas.ini", ip, "MODELO", "ND", False)
                            geral.gravaArquivoini("Maquinas.ini", ip, "SERIE", "ND", False)
                            If ipserro = "" Then
                                ipserro = ip
                            Else
                                ipserro = ipserro & "," & ip
                            End If
                        End If

                    End If

                End While
                reader.Close()
                reader.Dispose()

                ' Config.ini is rewritten only when at least one new IP was found. populaips then
                ' reloads the list so the readers see the merged set.
                If ipserro <> "" Then
                    If leitura.ips = "" Or leitura.ips = "ND" Then
                    Else
                        ipserro = ipserro & "," & leitura.ips
                    End If
                    geral.gravaArquivoini("Config.ini", "GERAL", "MONITORAMENTO", ipserro, False)
                    leitura.populaips()
                End If

                Threading.Thread.Sleep(1500)
                Try
                    ' If the rename fails, the error is only logged and ips.ini stays in place, so
                    ' the migration runs again on the next start.
                    IO.File.Move(arquivo, cpybkp)
                Catch ex As Exception
                    fnc.Logdebug("CONVERSAO", "ERRO ao renomear ips.ini!" & ex.Message)
                End Try

            Catch ex As Exception

                fnc.Logdebug("CONVERSAO", "ERRO ao converter ips.ini para novo formato: " & ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' verservico is stopped so that no 4-hour tick starts another check during the download. The
    ''' current exe is moved to .bkp, overwriting any older backup, and then the new file is
    ''' downloaded. On failure the backup is restored only when no exe exists. Both paths restart
    ''' verservico and call iniciaservico.
    ''' </summary>
    Private Sub Downupdatecontador()
        Try

            verservico.Stop()

            fnc.Logdebug("UPDATE", "REMOVENDO ARQUIVO ANTIGO")
            If IO.File.Exists(fnc.diratual & "UpdateContador.exe") Then
                My.Computer.FileSystem.MoveFile(fnc.diratual & "UpdateContador.exe", fnc.diratual & "UpdateContador.bkp", True)
            End If
            Threading.Thread.Sleep(1200)
            Dim urldownload As String = "http://www.printcounter.example/newcontador/UpdateContador.zip"

            Dim Client As New System.Net.WebClient
            Dim proxy As New Net.WebProxy
            proxy.BypassProxyOnLocal = True

            ' An endproxy of ND means no proxy address is set, so a WebProxy without an address is
            ' used. Otherwise the configured address is used with local bypass on. In both cases,
            ' if either the user or the password is ND, the process's default credentials are used
            ' instead of the configured pair.
            If fnc.endproxy = "ND" Then
                If fnc.userproxy = "ND" Or fnc.passproxy = "ND" Then
                    proxy.Credentials = Net.CredentialCache.DefaultCredentials
                Else
                    proxy.Credentials = New Net.NetworkCredential(fnc.userproxy, fnc.passproxy)

                End If
            Else
                proxy = New Net.WebProxy(fnc.endproxy, True)
                If fnc.userproxy = "ND" Or fnc.passproxy = "ND" Then
                    proxy.Credentials = Net.CredentialCache.DefaultCredentials
                Else
                    proxy.Credentials = New Net.NetworkCredential(fnc.userproxy, fnc.passproxy)
                End If
            End If


            Client.Proxy = proxy
            fnc.Logdebug("UPDATE", "EFETUANDO DOWNLOAD DO UPDATE!")
            Client.DownloadFile(urldownload, fnc.diratual & "UpdateContador.exe")
            fnc.Logdebug("UPDATE", "DOWNLOAD CONCLUIDO, INICIANDO TIMER DE UPDATE E SERVIÇO")
            verservico.Start()
            iniciaservico()
        Catch ex As Exception
            fnc.Logdebug("DOWN SMI", ex.ToString)
            If Not IO.File.Exists(fnc.diratual & "UpdateContador.exe") And IO.File.Exists(fnc.diratual & "UpdateContador.bkp") Then
                My.Computer.FileSystem.MoveFile(fnc.diratual & "UpdateContador.bkp", fnc.diratual & "UpdateContador.exe")
            End If
            verservico.Start()
            iniciaservico()
        End Try

    End Sub

    ''' <summary>
    ''' Keeps DorreVikConfig.exe current, using the same proxy rules as Downupdatecontador. It
    ''' returns False only when the exe exists and the version reply is empty or exactly "ERRO";
    ''' this test is case-sensitive, unlike the Contains check in Verificaupdates. Every other
    ''' outcome returns True, including any exception caught below. A missing exe is downloaded
    ''' without a backup.
    ''' </summary>
    Public Function MTSconfig() As Boolean
        Try
            fnc.Logdebug("ATUALIZAÇÃO", "VERIFICANDO CONFIGURADOR!")

            Dim urldownload As String = "http://www.printcounter.example/newcontador/DorreVikConfig.zip"
            Dim Client As New System.Net.WebClient
            Dim proxy As New Net.WebProxy
            proxy.BypassProxyOnLocal = True

            If fnc.endproxy = "ND" Then
                If fnc.userproxy = "ND" Or fnc.passproxy = "ND" Then
                    proxy.Credentials = Net.CredentialCache.DefaultCredentials
                Else
                    proxy.Credentials = New Net.NetworkCredential(fnc.userproxy, fnc.passproxy)

                End If
            Else
                proxy = New Net.WebProxy(fnc.endproxy, True)
                If fnc.userproxy = "ND" Or fnc.passproxy = "ND" Then
                    proxy.Credentials = Net.CredentialCache.DefaultCredentials
                Else
                    proxy.Credentials = New Net.NetworkCredential(fnc.userproxy, fnc.passproxy)
                End If
            End If
            Client.Proxy = proxy

            If IO.File.Exists(fnc.diratual() & "DorreVikConfig.exe") Then
                Dim versaoatual As String = GetFileVersionInfo(fnc.diratual() & "DorreVikConfig.exe").ToString
                fnc.Logdebug("ATUALIZAÇÃO CONFIGURADOR ", "VERSAO ATUAL: " + versaoatual)
                Dim versaonova = fnc.GetPage("http://www.printcounter.example/newcontador/update.php?tipo=NEWcontadorconfig", False)
                If versaonova = "" Or versaonova = "ERRO" Then
                    fnc.Logdebug("ATUALIZAÇÃO CONFIGURADOR ", "ERRO AO PEGAR A VERSÃO NOVA: " & versaonova)
                    Return False
                Else
                    If New Version(versaoatual) < New Version(versaonova) Then
                        fnc.Logdebug("ATUALIZAÇÃO CONFIGURADOR ", "HÁ VERSÕES MAIS RECENTES DO CONFIGURADOR!")
                        Try
                            ' The old executable is kept as .bkp, overwriting a previous one, so
                            ' the catch below can put it back if the download fails.
                            My.Computer.FileSystem.MoveFile(fnc.diratual() & "DorreVikConfig.exe", fnc.diratual() & "DorreVikConfig.bkp", True)
                            Threading.Thread.Sleep(1500)
                            Client.DownloadFile(urldownload, fnc.diratual & "DorreVikConfig.exe")
                        Catch ex As Exception
                            fnc.Logdebug("ATUALIZAÇÃO CONFIGURADOR VV", ex.ToString)
                            ' The backup is restored only when the download left no exe behind, so
                            ' a file that was written is never replaced.
                            If Not IO.File.Exists(fnc.diratual() & "DorreVikConfig.exe") And IO.File.Exists(fnc.diratual() & "DorreVikConfig.bkp") Then
                                My.Computer.FileSystem.MoveFile(fnc.diratual() & "DorreVikConfig.bkp", fnc.diratual() & "DorreVikConfig.exe")
                            End If
                            Return True
                        End Try
                    Else
                        fnc.Logdebug("ATUALIZAÇÃO CONFIGURADOR ", "NÃO É NECESSÁRIO ATUALIZAR!")
                    End If
                End If
            Else
                Client.DownloadFile(urldownload, fnc.diratual & "DorreVikConfig.exe")
                fnc.Logdebug("ATUALIZAÇÃO CONFIGURADOR ", "ATUALIZANDO EXECUTAVEL")
            End If

            Return True
        Catch ex As Exception

            Return True
        End Try

    End Function



    Private Function GetFileVersionInfo(ByVal filename As String)
        If Not (IO.File.Exists(filename)) Then Return "0.0.0.0"
        Try
            Return Version.Parse(FileVersionInfo.GetVersionInfo(filename).FileVersion)
        Catch ex As Exception
            Return "0.0.0.0"
        End Try
    End Function

    Protected Overrides Sub OnStop()

        Try
            ' Resets the shared read state to the same ND marker the rest of the code checks for,
            ' so a later OnStart within the same process begins clean.
            fnc.ipslidos = "ND"
            fnc.novosips = False
        Catch ex As Exception

        End Try

        verservico.Stop()
        Tmonitor.Stop()
    End Sub

    ''' <summary>
    ''' Fired every 3 hours by Tmonitor: a network read followed by a USB read. Exceptions are
    ''' logged, so the timer keeps running.
    ''' </summary>
    Private Sub Monitoramento(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)
        Try
            leitura.Lerips()
            listamaqusb()

        Catch ex As Exception
            fnc.Logdebug("MONITORAMENTO", ex.ToString)

        End Try

    End Sub
    Private Sub Fazleiturainicial(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)
        Try
            ' Stopped before reading, so this handler runs a single time; later reads come from
            ' Monitoramento.
            leiturainicial.Stop()
            leitura.Lerips()
            listamaqusb()
        Catch ex As Exception
            fnc.Logdebug("LEITURA INICIAL", ex.ToString)
        End Try

    End Sub


    Public Sub varrermaquinassoumavez()
        Try
            fnc.Logdebug("LEITURA", "Tentando localizar impressoras não configuradas na lista!")
            Dim gethostep As System.Net.IPHostEntry = System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName())
            Dim gethost As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
            ' Splitting on dots assumes a four-part IPv4 address; any other format makes the
            ' indexing below throw, and the outer catch logs it.
            Dim endip() As String = gethostep.AddressList(0).ToString.Split(".")
            Dim inicio As String = endip(0) & "." & endip(1) & "." & endip(2) & "." & "2"
            Dim fim As String = endip(0) & "." & endip(1) & "." & endip(2) & "." & "254"

            Dim separaip As Integer = inicio.LastIndexOf(".")
            Dim ipfim As Integer = fim.LastIndexOf(".")

            Dim inici As String = inicio.Substring(separaip + 1)

            Dim final As String = fim.Substring(ipfim + 1)
            ' The substrings taken from inicio and fim always parse to 2 and 254, the loop bounds.
            Dim ipini As Integer = Integer.Parse(inici)
            Dim ipfin As Integer = Integer.Parse(final)

            For index = ipini To ipfin
                Try
                    Dim enderecopor() As String = inicio.Split(".")
                    Dim iptest As String = enderecopor(0) & "." & enderecopor(1) & "." & enderecopor(2) & "." & index

                    fnc.Logdebug("VARRENDO REDE: ", "################## " & iptest & "##################")
                    Try

                        Dim responde As Boolean = leitura.Testamaquina(iptest)
                        If responde Then
                            leitura.Fazleitura(iptest)
                            fnc.Logdebug("LEITURA SO1X", "Pego IP " & iptest & " que não existia configurado para leitura!")
                        End If

                        Threading.Thread.Sleep(1)

                    Catch ex As Exception
                        fnc.Logdebug("LEITURA SO1X ERRO VM 1:", ex.ToString)
                    End Try

                Catch ex As Exception
                    fnc.Logdebug("LEITURA SO1X ERRO VM 2:", ex.ToString)
                End Try
            Next

        Catch ex As Exception
            fnc.Logdebug("LEITURA SO1X", ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Enumerates USB printers. Each entry value is split on commas into a device path and a model.
    ''' The printer is asked over PJL for a better model name, and the counter command is chosen by
    ''' brand. The serial is read from the registry. A report is sent through GetPage only when both
    ''' a non-zero counter and a known serial were obtained.
    ''' </summary>
    Public Sub listamaqusb()
        Try
            fnc.Logdebug("LEITURA USB", "Iniciando varredura automatica de USB!")
            Dim devices As System.Collections.Specialized.NameValueCollection = UsbPrinterConnector.EnumDevices(True, False, True)
            If devices.Keys.Count > 0 Then
                fnc.Logdebug("LEITURA USB", "Encontrado " & devices.Keys.Count & " dispositivos USB")
                For index = 0 To devices.Keys.Count - 1
                    Dim key As String
                    Dim value As String
                    key = devices.Keys.Item(index)
                    value = devices.Get(key)
                    fnc.Logdebug("LEITURA USB", key)
                    fnc.Logdebug("LEITURA USB", value)

                    ' Indexes 0 and 1 are read below, so a value without a comma throws; the
                    ' single outer catch then ends the whole USB pass.
                    Dim Separa() As String = value.Split(",")

                    Dim usbpath As String = Separa(0)
                    Dim usbmodelo As String = Separa(1)

                    ' The fourth #-separated part of the path is later passed to pegaserie as the
                    ' device class key.
                    Dim reg() As String = usbpath.Split("#")

                    fnc.Logdebug("LEITURA USB", "Modelo: " & usbmodelo)

                    fah.usb.conn.SendPJLCommandToUSB("INFO ID", usbpath)

                    Dim usbmodelotemp As String = fah.usb.conn.ReadPJLFromUsb(usbpath, "ID")
                    fnc.Logdebug("LEITURA USB", "Modelo Temp: " & usbmodelotemp)
                    If usbmodelotemp <> "ND" And usbmodelotemp <> "" Then
                        ' The reply is split into non-empty CRLF lines, and the second line is
                        ' taken as the model with quotes removed. Example: the lines @PJL INFO ID
                        ' and "Model X" give Model X.
                        usbmodelo = usbmodelotemp.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)(1).Replace("""", "").Trim()
                    End If


                    fnc.Logdebug("LEITURA USB", "Modelo Inicial: " & usbmodelotemp)
                    fnc.Logdebug("LEITURA USB", "Modelo Final: " & usbmodelo)
                    Dim usbcont As String = ""

                    ' Both the PJL model and the name from enumeration are checked, so the brand
                    ' is recognized if either one contains it.
                    If usbmodelo.ToLower.Contains("brother") Or Separa(1).ToLower.Contains("brother") Then
                        'Verificar contador brother
                        fnc.Logdebug("LEITURA USB", "Tentando buscar contador, impressora BROTHER")
                        fah.usb.conn.SendPJLCommandToUSB("DINQUIRE TOTALPAGE", usbpath)
                        ' apenasnumero keeps only the digits of the reply and returns 0 when there
                        ' are none; the Integer becomes text here.
                        usbcont = apenasnumero(fah.usb.conn.ReadPJLFromUsb(usbpath, "TOTALPAGE"))

                    ElseIf usbmodelo.ToLower.Contains("dascom") Or Separa(1).ToLower.Contains("dascom") Then
                        'Verificar contador dascom
                        fnc.Logdebug("LEITURA USB", "DASCOM não homologada!")
                    Else
                        'Verificar contador outras brands
                        fnc.Logdebug("LEITURA USB", "Tentando buscar contador USB")
                        fah.usb.conn.SendPJLCommandToUSB("INFO PAGECOUNT", usbpath)
                        usbcont = apenasnumero(fah.usb.conn.ReadPJLFromUsb(usbpath, "PAGECOUNT"))
                    End If
                    fnc.Logdebug("LEITURA USB", "Contador " & usbcont)
                    'Verificar serie
                    Dim usbserie As String = pegaserie(reg(3), usbpath)
                    fnc.Logdebug("LEITURA USB", "Serie: " & usbserie)

                    ' A failed counter read arrives as "0", because apenasnumero returns 0 on
                    ' failure.
                    If usbcont = "" Or usbcont = "0" Then
                        fnc.Logdebug("LEITURA USB", "Impressora: " & usbmodelo & " - " & usbserie & " - Não foi possível buscar contador!")
                    Else

                        ' pegaserie returns ND on failure. A missing registry value comes back as
                        ' Nothing, which Visual Basic treats as equal to "", so this test catches
                        ' it too.
                        If usbserie = "" Or usbserie = "ND" Then
                        Else
                            fnc.Logdebug("LEITURA USB", "Impressora: " & usbmodelo & " - " & usbserie & " - Contador: " & usbcont)

                            ' Only the model is URL-escaped. All fields not read over USB are sent
                            ' as 0, and ip=USB marks the source of the reading.
                            fnc.GetPage(fnc.siteglobal & "?modelo=" & Uri.EscapeDataString(usbmodelo) & "&serie=" & usbserie & "&pb=" & usbcont & "&cor=0&copiapb=0&copiacor=0&imppb=0&impcor=0&scan=0&alimentador=0&duplex=0&scanpb=0&scancor=0&trocapb=0&trocac=0&trocam=0&trocay=0&ip=USB&versao=" & fnc.versaoatual & "&nomepc=" & fnc.nomecompleto, True)

                        End If

                    End If


                Next
                fnc.Logdebug("USB", "Finalizado Leitura de USB")

            Else
                fnc.Logdebug("USB", "Não encontrado nenhuma impressora USB ligada!")
            End If
        Catch ex As Exception
            ' A "Not connected" message is treated as the normal absence of a printer and is only
            ' logged locally. Any other error is also sent out through LogPage.
            If ex.Message.Contains("Not connected") Then
                fnc.Logdebug("USB", "Impressora USB não conectada!")
            Else
                fnc.LogPage(fnc.nomecompleto & " - USB - " & ex.ToString)
                fnc.Logdebug("ERRO USB", ex.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Converts the \\?\ prefix of the device path into the ##?# form used in the names of registry
    ''' keys under DeviceClasses. It then reads "Serial Number" from that device's "#\Device
    ''' Parameters" key. A missing key makes OpenSubKey return Nothing, and the resulting exception
    ''' returns ND.
    ''' </summary>
    Public Function pegaserie(ByVal reg As String, ByVal chave As String) As String
        Dim nulo As String = "ND"
        Dim serie As String
        Try


            chave = Replace(chave, "\\?\", "##?#")
            fnc.Logdebug("CAMINHO USB:", "SYSTEM\CurrentControlSet\Control\DeviceClasses\" & reg & "\" & chave & "\#\Device Parameters\Serial Number ???")
            serie = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\DeviceClasses\" & reg & "\" & chave & "\#\Device Parameters\", False).GetValue("Serial Number")

            Return serie

        Catch ex As Exception
            Return nulo

        End Try

    End Function

    ''' <summary>
    ''' Joins every digit run into one number and returns 0 when that fails. Examples:
    ''' "TOTALPAGE=12345" gives 12345 and "1,234" gives 1234. No digits at all makes
    ''' Convert.ToInt32("") throw, giving 0, and a result above Int32.MaxValue also gives 0.
    ''' </summary>
    Public Function apenasnumero(ByVal value As String) As Integer
        Try
            Dim Result As String = String.Empty
            Dim MyCollection As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(value, "\d+")
            For Each Match As Text.RegularExpressions.Match In MyCollection
                Result += Match.ToString
            Next
            Return Convert.ToInt32(Result)

        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region " Add Service Main to allow starting from within studio "

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    ''' <remarks></remarks>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()

        ' When run from a console, OnStart is called directly, the process blocks on Console.Read,
        ' and then OnStop is called. Under the service control manager, ServiceBase.Run hosts the
        ' same instance.
        Dim Servico As New DorreVik()


        If Environment.UserInteractive Then
            Servico.OnStart(Nothing)

            Console.WriteLine("")
            Console.WriteLine("")
            Console.WriteLine("")
            Console.WriteLine("")
            Console.WriteLine("Press any key to stop the service")
            Console.Read()
            Servico.OnStop()

        Else
            System.ServiceProcess.ServiceBase.Run(Servico)

        End If


    End Sub

#End Region

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'DorreVik
        '
        Me.ServiceName = "DorreVik"

    End Sub

End Class
