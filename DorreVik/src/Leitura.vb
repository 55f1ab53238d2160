' Reads a comma-separated list of printer addresses from Config.ini, queries each printer through
' pega, and reports its counters to a remote page. populaips must run before Lerips, because they
' share the module-level ips string. Lerips hands each address to Fazleitura. Fazleitura retries
' the model query, shortens the name with Ajustamodelos, and makes sure a per-model INI under the
' Maquinas folder holds that model's query keys, downloading them when missing. It then queries
' every configured key and sends all values in one GetPage request. Testamaquina is a separate
' reachability check built from a ping and the same model query.
Imports System
Imports System.Threading
Imports System.Linq
Imports System.Net.NetworkInformation
Imports System.IO

Module leitura

    ''' <summary>
    ''' Written by populaips and read by Lerips. Both "ND" and "" mean no machines are configured,
    ''' so Lerips does nothing until populaips has loaded a real list.
    ''' </summary>
    Public ips As String = "ND"

    Sub populaips()

        ' diratual() is concatenated directly, so its result must already end with a path
        ' separator for the file to be found.
        Dim dir = diratual() & "Config.ini"

        ' When the file is missing, ips keeps its previous value, so a list loaded earlier stays
        ' in effect.
        If IO.File.Exists(dir) Then

            ' The "ND" default also covers a file that exists but has no such key.
            ips = lerini(dir, "GERAL", "MONITORAMENTO", "ND")
            Logdebug("POPULA IP", "CARREGADO: " & ips)

        Else
            Logdebug("POPULA IP", "NÃO HÁ CONFIGURAÇÃO DE MAQUINAS PARA MONITORAR!")
        End If


    End Sub

    Sub Lerips()

        Logdebug("LEITURA IP", "INICIANDO LEITURA DE MAQUINAS")


        ' Returns early for both the initial value and the default written by populaips.
        If ips = "" Or ips = "ND" Then
            Logdebug("LEITURA IP", "NÃO HÁ CONFIGURAÇÃO DE MAQUINAS Á SEREM MONITORADAS!")
            Exit Sub
        End If

        ' An exception escaping to this handler ends the loop, so the remaining addresses are
        ' skipped on this pass.
        Try
            Dim lista As String() = ips.Split(","c)

            For i = 0 To lista.Length - 1

                Fazleitura(lista(i))


            Next

        Catch ex As Exception

            Logdebug("LEITURA IP", "ERRO " & ex.ToString)

        End Try

    End Sub

    Public Sub Fazleitura(ByVal xip As String)

        Try

            Try
                Logdebug("LEITURA IP", "Tentando se conectar ao IP: " & xip)

                ' The loop below makes up to five model queries. Attempts 1 to 4 that return "ND"
                ' or an empty string sleep 8 seconds; the fifth failure ends the reading. A dead
                ' address therefore costs about 32 seconds.
                Dim cont As Integer = 0

                Dim modelo As String

                While 1 = 1

                    cont = cont + 1

                    modelo = pega(xip, "1.3.6.1.2.1.25.3.2.1.3.1").Trim

                    Logdebug("INFO", xip & " - " & modelo)

                    Logdebug("LEITURA SIS", "IP " & xip & " - Modelo: " & modelo)


                    If modelo = "ND" Or modelo = "" Then

                        If cont < 5 Then
                            Logdebug("LEITURA SIS", "ERRO AO COMUNICAR COM: " & xip & " TENTANDO NOVAMENTE! " & cont & " DE 5")
                            Thread.Sleep(8000)

                        Else

                            Logdebug("LEITURA SIS", "NÃO FOI POSSÍVEL CONECTAR COM " & xip)
                            Exit Sub
                        End If


                    Else
                        Exit While

                    End If

                End While

                Try

                    modelo = Ajustamodelos(modelo)

                    ' Example: "RICOH AFICIO MP 2550 PCL" becomes "RICOH-MP 2550 PCL" in
                    ' Ajustamodelos. Three words remain, so it is cut to "RICOH-MP 2550". That
                    ' gives the file Maquinas\RICOH-MP-2550.ini and the INI section "RICOH-MP
                    ' 2550".
                    Dim aux() As String = modelo.Split(" "c)

                    If aux.Count > 2 Then

                        modelo = aux(0) & " " & aux(1)

                    End If


                    Dim dirmaquinas As String = diratual() & "Maquinas"

                    If IO.Directory.Exists(dirmaquinas) = False Then

                        IO.Directory.CreateDirectory(dirmaquinas)

                    End If

                    Dim nomearquivo As String = Replace(modelo, " ", "-")

                    Dim arquivomodelo As String = diratual() & "Maquinas\" & nomearquivo & ".ini"

                    ' The base is normalized to a single trailing separator, so the prefix check
                    ' cannot match a sibling folder such as "MaquinasX". A model whose file path
                    ' resolves outside the folder ends the reading.
                    Dim basemaquinas As String = Path.GetFullPath(dirmaquinas).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

                    If Not Path.GetFullPath(arquivomodelo).StartsWith(basemaquinas, StringComparison.OrdinalIgnoreCase) Then
                        Logdebug("ERRO CAPTURA MODELO", "Modelo inválido: " & modelo)
                        Exit Sub
                    End If

                    ' The reply is expected to be INI text with "<BR>" as line breaks. "ERRO" or
                    ' "ND" marks a failed lookup, and in that case nothing is read from the
                    ' printer.
                    Dim xreplymib As String = GetPage("http://contador.example/newcontador/mib.php?modelo=" & Uri.EscapeDataString(modelo), False)

                    If xreplymib.Trim = "ERRO" Or xreplymib.Trim = "ND" Then

                        Logdebug("ERRO CAPTURA MODELO", "Resposta: " & xreplymib)

                    Else


                        ' The whole reply is upper-cased before writing, so its section header
                        ' matches the modelo.ToUpper lookups below. This also lets "<br>" in any
                        ' case be turned into a line break.
                        xreplymib = Replace(xreplymib.ToUpper, "<BR>", vbNewLine)



                        ' The reply is appended only when the file is missing or its model section
                        ' has no serie key. A complete file is downloaded once and reused, but a
                        ' file without serie gets another copy appended on every pass.
                        If IO.File.Exists(arquivomodelo) Then


                            If lerini(arquivomodelo, modelo.ToUpper, "serie", "ND") = "ND" Then

                                Dim sw As New StreamWriter(arquivomodelo, True)
                                sw.WriteLine(xreplymib)
                                sw.Close()

                            End If

                        Else

                            Dim sw As New StreamWriter(arquivomodelo, True)
                            sw.WriteLine(xreplymib)
                            sw.Close()

                        End If

                        ' Each key below holds a query identifier that is passed to pega. A
                        ' missing key or the value "0" leaves "0", and that counter is then sent
                        ' as "0" without querying the printer.
                        Dim serie As String = lerini(arquivomodelo, modelo.ToUpper, "serie", "ND")

                        If serie <> "0" Then
                            serie = pega(xip, serie)
                        End If


                        ' The serial is the one required value. An "ND" result stops the reading
                        ' before any counter is queried or anything is sent, while a configured
                        ' "0" passes through.
                        If serie = "ND" Then
                            Logdebug("ERRO LEITURA", "IMPRESSORA: " & modelo & " NÃO FOI POSSÍVEL LOCALIZAR A SÉRIE DA IMPRESSORA! CANCELANDO OPERAÇÃO!")
                            Exit Sub

                        End If

                        Dim pb As String = lerini(arquivomodelo, modelo.ToUpper, "pb", "0")
                        If pb <> "0" Then
                            pb = pega(xip, pb)
                        End If

                        Dim cor As String = lerini(arquivomodelo, modelo.ToUpper, "cor", "0")
                        If cor <> "0" Then
                            cor = pega(xip, cor)
                        End If

                        Dim copiapb As String = lerini(arquivomodelo, modelo.ToUpper, "copiapb", "0")
                        If copiapb <> "0" Then
                            copiapb = pega(xip, copiapb)
                        End If

                        Dim copiacor As String = lerini(arquivomodelo, modelo.ToUpper, "copiacor", "0")
                        If copiacor <> "0" Then
                            copiacor = pega(xip, copiacor)
                        End If

                        Dim imppb As String = lerini(arquivomodelo, modelo.ToUpper, "imppb", "0")
                        If imppb <> "0" Then
                            imppb = pega(xip, imppb)
                        End If

                        Dim impcor As String = lerini(arquivomodelo, modelo.ToUpper, "impcor", "0")
                        If impcor <> "0" Then
                            impcor = pega(xip, impcor)
                        End If

                        Dim scanpb As String = lerini(arquivomodelo, modelo.ToUpper, "scanpb", "0")
                        If scanpb <> "0" Then
                            scanpb = pega(xip, scanpb)
                        End If

                        Dim scancor As String = lerini(arquivomodelo, modelo.ToUpper, "scancor", "0")
                        If scancor <> "0" Then
                            scancor = pega(xip, scancor)
                        End If

                        Dim alimentador As String = lerini(arquivomodelo, modelo.ToUpper, "alimentador", "0")
                        If alimentador <> "0" Then
                            alimentador = pega(xip, alimentador)
                        End If


                        Dim duplex As String = lerini(arquivomodelo, modelo.ToUpper, "duplex", "0")
                        If duplex <> "0" Then
                            duplex = pega(xip, duplex)
                        End If

                        Dim tonerhex As String = lerini(arquivomodelo, modelo.ToUpper, "tonerhex", "0")
                        If tonerhex <> "0" Then
                            tonerhex = pega(xip, tonerhex)
                        End If

                        Dim tonerpb As String = "0"

                        ' tonerpb is looked up only when no tonerhex key is configured; otherwise
                        ' trocapb is sent as "0". The tonerhex value itself does not appear in the
                        ' request below.
                        If tonerhex = "0" Then


                            tonerpb = lerini(arquivomodelo, modelo.ToUpper, "tonerpb", "0")
                            If tonerpb <> "0" Then
                                tonerpb = pega(xip, tonerpb)
                            End If
                        Else
                            tonerpb = "0"
                        End If

                        Dim tonerc As String = lerini(arquivomodelo, modelo.ToUpper, "tonerc", "0")
                        If tonerc <> "0" Then
                            tonerc = pega(xip, tonerc)
                        End If
                        Dim tonerm As String = lerini(arquivomodelo, modelo.ToUpper, "tonerm", "0")
                        If tonerm <> "0" Then
                            tonerm = pega(xip, tonerm)
                        End If
                        Dim tonery As String = lerini(arquivomodelo, modelo.ToUpper, "tonery", "0")
                        If tonery <> "0" Then
                            tonery = pega(xip, tonery)
                        End If


                        ' Only modelo is URL-escaped; every other value goes into the query string
                        ' exactly as pega returned it.
                        Dim sitefinal = siteglobal & "?modelo=" & Uri.EscapeDataString(modelo) & "&serie=" & serie & "&pb=" & pb & "&cor=" & cor &
                            "&copiapb=" & copiapb & "&copiacor=" & copiacor & "&imppb=" & imppb & "&impcor=" & impcor & "&scan=" & scanpb &
                            "&alimentador=" & alimentador & "&duplex=" & duplex & "&scanpb=" & scanpb & "&scancor=" & scancor & "&trocapb=" & tonerpb &
                            "&trocac=" & tonerc & "&trocam=" & tonerm & "&trocay=" & tonery & "&ip=" & xip & "&versao=" & versaoatual & "&nomepc=" & nomecompleto

                        ' The reply is not checked, so a failed upload only shows up in whatever
                        ' GetPage logs itself.
                        GetPage(sitefinal, True)


                    End If

                Catch ex As Exception
                    Logdebug("ERRO MODEL", ex.ToString)

                End Try

            Catch ex As Exception


                ' Socket errors whose message contains this fragment are ignored silently. Every
                ' other failure is reported with LogPage and logged as a disconnected printer.
                If ex.Message.Contains("de soquete foi tentada em um") Then


                Else

                    LogPage(nomecompleto + " - ERRO IP 0 " + xip + " - " & ex.Message)
                    Logdebug("Leitura", "Impressora " + nomecompleto + " - " + xip + " - não está conectada!")

                End If


            End Try

        Catch ex As Exception

            ' Last-resort handler, which also covers errors thrown by the logging calls in the
            ' handler above.
            LogPage(nomecompleto & " - ERRO IP 1" & xip & " - " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Every rule tests and replaces starting from the original modelo, so when several rules
    ''' match, the last one wins. For example, "HP LASERJET PRO MFP M428" first becomes "HP-MFP
    ''' M428", but the later "HP LASERJET" rule overwrites that with "HP PRO MFP M428". A name that
    ''' matches no rule is returned unchanged.
    ''' </summary>
    Public Function Ajustamodelos(modelo As String) As String


        Dim newmod = modelo

        If modelo.ToUpper.Contains("HP LASERJET PRO MFP") Then
            newmod = Replace(modelo, "HP LASERJET PRO MFP", "HP-MFP")

        End If

        If modelo.ToUpper.Contains("HP LASERJET PROFESSIONAL") Then
            newmod = Replace(modelo, "HP LASERJET PROFESSIONAL", "HP-PRO")

        End If


        If modelo.ToUpper.Contains("HP LASERJET") Then
            newmod = Replace(modelo, "HP LASERJET", "HP")

        End If

        If modelo.ToUpper.Contains("HP COLOR LASERJET") Then
            newmod = Replace(modelo, "HP COLOR LASERJET", "HP-COLOR")

        End If

        If modelo.ToUpper.Contains("RICOH AFICIO MP") Then
            newmod = Replace(modelo, "RICOH AFICIO MP", "RICOH-MP")

        End If

        If modelo.ToUpper.Contains("XEROX WORKCENTRE") Then
            newmod = Replace(modelo, "XEROX WORKCENTRE", "XEROX-WORKCENTRE")

        End If

        If modelo.ToUpper.Contains("RICOH SP") Then
            newmod = Replace(modelo, "RICOH SP", "RICOH-SP")

        End If

        If modelo.ToUpper.Contains("KONICA MINOLTA BIZHUB PRESS") Then
            newmod = Replace(modelo, "KONICA MINOLTA BIZHUB PRESS", "KONICA")

        End If

        If modelo.ToUpper.Contains("HP OFFICEJET PRO") Then
            newmod = Replace(modelo, "HP OFFICEJET PRO", "HP-OFFICEJET-PRO")
        End If

        If modelo.ToUpper.Contains("CANON IR-ADV") Then
            newmod = Replace(modelo, "CANON IR-ADV", "CANON-IR-ADV")
        End If

        If modelo.ToUpper.Contains("HP DESIGNJET") Then
            newmod = Replace(modelo, "HP DESIGNJET", "HP-DESIGNJET")
        End If


        Return newmod

    End Function

    ''' <summary>
    ''' Efetua um teste PING no equipamento e verifica se ele responde via SNMP
    ''' </summary>
    ''' <param name="xip">IP do equipamento a ser testado</param>
    ''' <returns>True ou False</returns>
    Public Function Testamaquina(xip As String) As Boolean

        ' Ping.Send throws on an invalid or unresolvable address; that lands in the catch below
        ' and returns False.
        Try

            Dim pingSender As New Ping
            Dim reply As PingReply = pingSender.Send(xip)

            Logdebug("TESTE DE IP", xip & " - " & reply.Status.ToString)

            ' Only these two unreachable statuses stop the check here. A timeout or other failure
            ' status still goes on to the model query, so a device that does not answer ping can
            ' still pass.
            If reply.Status = IPStatus.DestinationHostUnreachable Or reply.Status = IPStatus.DestinationNetworkUnreachable Then
                Return False
            End If


            Dim modelo As String = pega(xip, "1.3.6.1.2.1.25.3.2.1.3.1")

            ' Only "ND" counts as failure here, so an empty model reply returns True, whereas
            ' Fazleitura retries on an empty reply as well.
            If modelo = "ND" Then
                Logdebug("TESTE DE IP: ", "FALSE")

                Return False

            Else
                Logdebug("TESTE DE IP: ", "TRUE")

                Return True
            End If


        Catch ex As Exception

            Logdebug("ERRO TESTE DE IP", ex.ToString)

            Return False


        End Try


    End Function
 

End Module
