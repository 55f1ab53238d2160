Imports System.IO
Imports Xunit

Public Class NorvoTiaTests

    <Fact>
    Public Sub Start_reads_debug_and_proxy_and_checks_for_updates_at_once()
        Dim log As String = Inicia("UpdateContador.exe", ConfigIni("DEBUG=1", "SENHA=naocifrada" & vbCrLf), "INICIANDO VERIFICAÇÃO POR ATUALIZAÇÕES")
        Assert.Contains("INFO PROXY: 127.0.0.1:" & Porta, log)
        Assert.Contains("APARENTA ESTAR CORROMPIDO", log)
        Assert.Contains("SENHA=" & vbCrLf, log)
        Assert.Contains("INICIANDO VERIFICAÇÃO POR ATUALIZAÇÕES", log)
    End Sub

    <Theory>
    <InlineData("newcontador=9.0.0.0", "INICIANDO ATUALIZAÇÃO, HÁ VERSÕES RECENTES")>
    <InlineData("newcontador=1.0.0.0", "VERSÃO ATUAL DE DORREVIK É MAIS RECENTE!")>
    <InlineData("newcontador=1.0.0.0 ", "VERSÃO ATUAL DE DORREVIK É MAIS RECENTE!")>
    <InlineData("", "ERRO AO RETORNAR DADOS: ERRO")>
    Public Sub Update_check_compares_DorreViks_version_with_the_servers(ByVal versoes As String, ByVal esperado As String)
        Prepara("")
        File.WriteAllText(Path.Combine(Dados, "versoes.txt"), versoes)
        Dim servico As New NorvoTia.NorvoTia()
        ' The proxy is read before the update check, matching the order of the start-up run.
        servico.lerproxy()
        Dim saida As New StringWriter()
        Dim console As TextWriter = System.Console.Out
        ' Console output is captured so the printed messages can be asserted.
        System.Console.SetOut(saida)
        Try
            servico.verificaupdates()
        Finally
            ' Restored in Finally so later tests still write to the real console even if
            ' verificaupdates throws.
            System.Console.SetOut(console)
        End Try
        Assert.Contains(esperado, saida.ToString())
        ' DorreVik.exe must remain in place in every case, including the error case.
        Assert.True(File.Exists(Path.Combine(Pasta, "DorreVik.exe")))
    End Sub

End Class
