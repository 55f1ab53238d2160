Imports System.IO
Imports Xunit

Public Class DorreVikTests

    ''' <summary>
    ''' Four loopback addresses for the printers the test data serves; the last one reports a model
    ''' the server has no definition for.
    ''' </summary>
    Private Const Impressoras As String = "127.0.0.2,127.0.0.3,127.0.0.4,127.0.0.5"
    Private Const Ricoh As String = "modelo=RICOH-MP 2550&serie=E335M710092&pb=184220&cor=0&copiapb=61015&copiacor=0&imppb=123205&impcor=0&scan=4410&alimentador=0&duplex=0&scanpb=4410&scancor=0&trocapb=12&trocac=0&trocam=0&trocay=0&ip=127.0.0.2&versao="
    ' tonerhex is defined for this model, so tonerpb is not read and goes as 0.
    Private Const HpCor As String = "modelo=HP-COLOR CP2025&serie=CNCK912345&pb=20711&cor=9350&copiapb=0&copiacor=0&imppb=0&impcor=0&scan=0&alimentador=0&duplex=0&scanpb=0&scancor=0&trocapb=0&trocac=35&trocam=44&trocay=53&ip=127.0.0.3&versao="
    ' serie=0 in the definition: no serial read, 0 sent.
    Private Const Xerox As String = "modelo=XEROX-WORKCENTRE 3225&serie=0&pb=5120&"
    ''' <summary>
    ''' These prefixes end before the ip field; callers pass the ip to TemLeitura separately.
    ''' </summary>
    Private Const Brother As String = "modelo=Brother HL-L5100DN series&serie=E78112233&pb=15321&cor=0&"
    Private Const HpUsb As String = "modelo=HP LaserJet M402dn&serie=VNB3K04567&pb=48210&cor=0&"

    Private Shared Sub TemLeitura(ByVal inicio As String, Optional ByVal ip As String = Nothing)
        ' Passes when some received reading starts with the expected prefix and, if ip is given,
        ' also contains "&ip=<ip>&".
        Assert.Contains(Leituras(), Function(l) l.StartsWith(inicio) AndAlso (ip Is Nothing OrElse l.Contains("&ip=" & ip & "&")))
    End Sub

    <Fact>
    Public Sub Start_reads_config_and_proxy_and_blanks_credentials_that_fail_to_decrypt()
        ' Encrypted with the services' own class, so this user decrypts; the password below is not
        ' Base64, so Decrypt returns "ERRO".
        Dim usuario As String = New DorreVik.Cripto().Encrypt("joao")
        ' Waits until the service logs its automatic sweep, by which point the configuration and
        ' proxy have been loaded.
        Dim log As String = Inicia("DorreVik.exe", ConfigIni("DEBUG=1" & vbCrLf & "HTTP=V1" & vbCrLf & "LEITURA=10:30", "USUARIO=" & usuario & vbCrLf & "SENHA=naocifrada" & vbCrLf), "VARREDURA AUTOMATICA")
        Assert.Contains("MODO DEBUG ATIVADO!", log)
        Assert.Contains("PROTOCOLO V1 ATIVADO!", log)
        Assert.Contains("LEITURA NA HORA CONFIGURADA PARA: 10:30", log)
        Assert.Contains("END PROXY: 127.0.0.1:" & Porta, log)
        Assert.Contains("APARENTA ESTAR CORROMPIDO", log)
        ' The user decrypted fine yet is still blanked, because one failing key clears both.
        Assert.Contains("USUARIO=" & vbCrLf, log)
        Assert.Contains("SENHA=" & vbCrLf, log)
    End Sub

    <Fact>
    Public Sub Network_reading_sends_each_printers_counters_and_skips_unknown_models()
        Prepara(Impressoras)
        DorreVik.leitura.Lerips()
        TemLeitura(Ricoh)
        TemLeitura(HpCor)
        TemLeitura(Xerox, "127.0.0.4")
        Assert.Equal(3, Leituras().Length) ' none for 127.0.0.5, whose model the server does not know
        ' The expected file name is the adjusted model with its space turned into a hyphen.
        Assert.True(File.Exists(Path.Combine(Pasta, "Maquinas", "RICOH-MP-2550.ini")))
        Assert.False(File.Exists(Path.Combine(Pasta, "Maquinas", "ACME-LASER.ini")))
    End Sub

    <Fact>
    Public Sub Printer_that_never_answers_is_tried_five_times_then_given_up()
        ' No printer answers at this address, so every SNMP read times out.
        Prepara("127.0.0.9")
        Dim relogio As Stopwatch = Stopwatch.StartNew()
        DorreVik.leitura.Lerips()
        ' The upper bound leaves room for the time the five tries themselves take.
        Assert.InRange(relogio.Elapsed.TotalSeconds, 32, 45) ' 4 waits of 8 s between 5 tries
        Assert.Empty(Leituras())
    End Sub

    <Theory>
    <InlineData("RICOH AFICIO MP 2550", "RICOH-MP 2550")>
    <InlineData("HP COLOR LASERJET CP2025", "HP-COLOR CP2025")>
    <InlineData("HP LASERJET PRO MFP M426", "HP PRO MFP M426")>
    <InlineData("CANON IR-ADV C5535", "CANON-IR-ADV C5535")>
    Public Sub Ajustamodelos_last_matching_rule_wins(ByVal modelo As String, ByVal esperado As String)
        ' For example, "HP LASERJET PRO MFP M426" comes out as "HP PRO MFP M426".
        Assert.Equal(esperado, DorreVik.leitura.Ajustamodelos(modelo))
    End Sub

    <Fact>
    Public Sub Usb_reading_sends_each_printer_with_the_Brother_count_from_TOTALPAGE()
        Prepara("")
        Dim servico As New DorreVik.DorreVik()
        servico.listamaqusb()
        TemLeitura(Brother, "USB")
        TemLeitura(HpUsb, "USB")
    End Sub

    <Fact>
    Public Sub Scheduled_reading_once_its_hour_has_passed_reads_network_and_usb()
        Prepara(Impressoras)
        ' With the hour at 00:00, it has always passed by the time the test runs, so the reading
        ' happens at once.
        DorreVik.fnc.horaleituranahora = "00:00"
        Dim amanha As Date = Date.Today.AddDays(1)
        Dim servico As New DorreVik.DorreVik()
        servico.Fncleituranahora()
        TemLeitura(Ricoh)
        TemLeitura(Brother, "USB")
        ' Three network readings (Ricoh, HP colour, Xerox) plus the two USB printers make five.
        Assert.Equal(5, Leituras().Length)
        ' The next scheduled reading is at the same hour tomorrow.
        Dim proxima As Timers.Timer = GetType(DorreVik.DorreVik).GetField("leituranahora", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(servico)
        ' The next run must land within 5 s of the coming midnight; amanha is taken before the
        ' call so the bound does not move.
        Assert.InRange(Now.AddMilliseconds(proxima.Interval), amanha.AddSeconds(-5), amanha.AddSeconds(5))
    End Sub

    <Fact>
    Public Sub Sweep_reads_the_printers_found_on_the_hosts_network()
        Prepara("")
        Dim servico As New DorreVik.DorreVik()
        servico.varrermaquinassoumavez()
        TemLeitura(Ricoh)
        TemLeitura(HpCor)
        TemLeitura(Xerox, "127.0.0.4")
    End Sub

    <Fact>
    Public Sub Old_ips_ini_is_migrated_once_and_kept_as_ips_bkp()
        Prepara("127.0.0.2")
        File.Delete(Path.Combine(Pasta, "ips.bkp"))
        File.Delete(Path.Combine(Pasta, "Maquinas.ini"))
        File.WriteAllLines(Path.Combine(Pasta, "ips.ini"), {"127.0.0.3", "127.0.0.2"})
        Dim servico As New DorreVik.DorreVik()
        servico.Ipsantigos()
        Assert.Equal("127.0.0.3,127.0.0.2", DorreVik.leitura.ips)
        ' lerini's default here is "", so reading "ND" proves the migration wrote MODELO for the
        ' new address.
        Assert.Equal("ND", DorreVik.geral.lerini(Path.Combine(Pasta, "Maquinas.ini"), "127.0.0.3", "MODELO", ""))
        Assert.False(File.Exists(Path.Combine(Pasta, "ips.ini")))
        Assert.True(File.Exists(Path.Combine(Pasta, "ips.bkp")))
    End Sub

    <Fact>
    Public Sub Update_check_downloads_missing_files_leaves_current_ones_and_ends_on_ERRO()
        Prepara("")
        Dim configurador As String = Path.Combine(Pasta, "DorreVikConfig.exe")
        Dim atualizador As String = Path.Combine(Pasta, "UpdateContador.exe")
        Dim downloads As String = Path.Combine(Dados, "downloads")
        File.Copy(atualizador, Path.Combine(downloads, "UpdateContador.zip"), True)
        ' The configurator's zip holds Usb.dll's bytes, so a download shows up as that file's
        ' version.
        File.Copy(Path.Combine(Pasta, "Usb.dll"), Path.Combine(downloads, "DorreVikConfig.zip"), True)
        Dim servico As New DorreVik.DorreVik()
        Try
            File.WriteAllText(Path.Combine(Dados, "versoes.txt"), "NEWcontadorconfig=1.0.0.0" & vbLf & "NEWContadorUpdate=1.0.0.0")
            File.Delete(configurador)
            File.Delete(atualizador)
            ' Both files are missing, so both are expected to be fetched from the server's zips.
            servico.Verificaupdates()
            Assert.True(File.Exists(configurador))
            Assert.True(File.Exists(atualizador))

            Dim antes As New Date(2020, 1, 1)
            File.SetLastWriteTime(configurador, antes)
            File.SetLastWriteTime(atualizador, antes)
            ' Both files are now present, and the unchanged write times prove this run did not
            ' download again.
            servico.Verificaupdates()
            Assert.Equal(antes, File.GetLastWriteTime(configurador))
            Assert.Equal(antes, File.GetLastWriteTime(atualizador))

            ' The server offers 2.10.0 against a local 2.9.3, and the test expects a replacement,
            ' so versions must compare part by part as numbers rather than as text.
            File.Copy(Path.Combine(Pasta, "xunit.core.dll"), configurador, True) ' version 2.9.3
            File.WriteAllText(Path.Combine(Dados, "versoes.txt"), "NEWcontadorconfig=2.10.0" & vbLf & "NEWContadorUpdate=1.0.0.0")
            servico.Verificaupdates()
            Assert.Equal("1.0.0.0", FileVersionInfo.GetVersionInfo(configurador).FileVersion)

            ' Without a configurator line the server answers ERRO for it, and the test expects the
            ' updater not to be fetched afterward.
            File.WriteAllText(Path.Combine(Dados, "versoes.txt"), "NEWContadorUpdate=1.0.0.0")
            File.Delete(atualizador)
            servico.Verificaupdates()
            Assert.False(File.Exists(atualizador))
        Finally
            ' Restores the updater, since Inicia copies UpdateContador.exe into each service
            ' folder.
            File.Copy(Path.Combine(downloads, "UpdateContador.zip"), atualizador, True)
        End Try
    End Sub

End Class
