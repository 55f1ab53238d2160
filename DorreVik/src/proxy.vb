''' <summary>
''' Loads proxy settings from Config.ini in the diratual directory into the shared endproxy,
''' userproxy and passproxy fields, decrypting stored credentials with one Cripto instance. "ND",
''' the lerini default for a missing key, marks an absent value.
''' </summary>
Module proxy

    Dim tipocripto As Cripto = New Cripto
    Public Sub Lerproxy()
        Dim arquivo As String = "Config.ini"
        Try
            ' If the file is absent, nothing is assigned, so the shared fields keep their earlier
            ' values.
            If System.IO.File.Exists(diratual() & arquivo) Then
                Logdebug("PROXY", "CARREGANDO DADOS DE PROXY")
                Dim proxyIP As String = lerini(diratual() & arquivo, "PROXY", "IP", "ND")
                Dim proxyPort As String = lerini(diratual() & arquivo, "PROXY", "PORTA", "ND")
                Logdebug("PROXY:", "END PROXY: " & proxyIP & ":" & proxyPort)
                userproxy = lerini(diratual() & arquivo, "PROXY", "USUARIO", "ND")
                passproxy = lerini(diratual() & arquivo, "PROXY", "SENHA", "ND")
                ' Decrypt only credentials that were actually present.
                If userproxy <> "ND" Then
                    userproxy = tipocripto.Decrypt(userproxy)
                End If
                If passproxy <> "ND" Then
                    passproxy = tipocripto.Decrypt(passproxy)
                End If
                ' An "ERRO" result from either credential resets both to ND and blanks both in the
                ' file.
                If userproxy = "ERRO" Or passproxy = "ERRO" Then
                    Logdebug("PROXY", "O ARQUIVO DE CONFIGURAÇÃO DO PROXY APARENTA ESTAR CORROMPIDO, ELE SERÁ APAGADO, FAVOR, RECRIA-LO!")
                    userproxy = "ND"
                    passproxy = "ND"
                    Try
                        ' A failed write is only logged, and loading continues.
                        gravaArquivoini(arquivo, "PROXY", "USUARIO", "", False)
                        gravaArquivoini(arquivo, "PROXY", "SENHA", "", False)
                    Catch ex As Exception
                        Logdebug("PROXY", "ARQUIVO DE PROXY NÃO PODE SER ALTERADO!")
                    End Try

                End If
                If proxyIP = "ND" Or proxyPort = "ND" Then
                    endproxy = "ND"
                Else
                    endproxy = proxyIP & ":" & proxyPort
                End If
                Logdebug("PROXY:", endproxy)
            End If

        Catch ex As Exception
            ' An exception stops loading midway, so some fields may already be updated.
            Logdebug("PROXY ERRO", ex.Message)
        End Try
    End Sub

End Module
