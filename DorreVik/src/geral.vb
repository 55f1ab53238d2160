Imports System.Text

''' <summary>
''' Config.ini e demais .ini pelas funções de perfil do Kernel32, e o nome deste computador.
''' </summary>
Module geral

    ''' <summary>
    ''' Auto picks the Unicode or ANSI entry point at run time.
    ''' </summary>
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
    ''' Used to encrypt values written with senha True; Lerproxy decrypts USUARIO and SENHA with the
    ''' same class.
    ''' </summary>
    Private tipocripto As New Cripto

    ''' <summary>
    ''' Takes a full path, unlike gravaArquivoini. Values longer than the 500-character buffer come
    ''' back cut.
    ''' </summary>
    Function lerini(ByVal file_name As String, ByVal section_name As String, ByVal key_name As String, ByVal default_value As String) As String
        Try

            Dim SB As New StringBuilder(500)

            GetPrivateProfileString(section_name, key_name, default_value, SB, 500, file_name)

            ' An empty value reads the same as a missing key, so both give default_value.
            If SB.ToString = "" Then
                Return default_value
            Else
                Return SB.ToString
            End If
        Catch ex As Exception
            Return default_value
        End Try
    End Function

    ''' <summary>Grava no .ini de nome relativo a diratual(); senha True grava o texto cifrado.</summary>
    Sub gravaArquivoini(ByVal nomearquivo As String, ByVal chave As String, ByVal titulo As String, ByVal txt As String, ByVal senha As Boolean)
        Try

            ' The name is relative to diratual(), so callers pass "Config.ini" rather than a full
            ' path.
            Dim arqinit As String = diratual() & nomearquivo
            If senha = True Then
                Dim txtcript As String = tipocripto.Encrypt(txt)
                WritePrivateProfileString(chave, titulo, txtcript, arqinit)
            Else
                WritePrivateProfileString(chave, titulo, txt, arqinit)
            End If
        Catch ex As Exception
            ' A failure is only logged; the caller gets no sign that nothing was written.
            Logdebug("GRAVA INI", ex.Message)
        End Try
    End Sub

    Sub nomedopc()
        ' GetPage puts this name at the head of each error line it logs.
        fnc.nomecompleto = My.Computer.Name
        Logdebug("INFO", "NOME DO COMPUTADOR: " & fnc.nomecompleto)
    End Sub

End Module
