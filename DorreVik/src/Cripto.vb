Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Cifra dos dados de proxy gravados no Config.ini (USUARIO e SENHA): TripleDES em Base64.
''' Compilada nos dois serviços, que leem o mesmo arquivo.
''' </summary>
Public Class Cripto

    Private Const chave As String = "DorreVik-NorvoTia-Proxy"

    Private Function Algoritmo() As TripleDESCryptoServiceProvider
        Dim des As New TripleDESCryptoServiceProvider
        des.Key = New MD5CryptoServiceProvider().ComputeHash(Encoding.UTF8.GetBytes(chave))
        des.Mode = CipherMode.ECB
        Return des
    End Function

    Public Function Encrypt(ByVal texto As String) As String
        Dim dados() As Byte = Encoding.UTF8.GetBytes(texto)
        Return Convert.ToBase64String(Algoritmo().CreateEncryptor().TransformFinalBlock(dados, 0, dados.Length))
    End Function

    ''' <summary>Devolve "ERRO" para um texto que não foi cifrado por Encrypt.</summary>
    Public Function Decrypt(ByVal texto As String) As String
        Try
            Dim dados() As Byte = Convert.FromBase64String(texto)
            Return Encoding.UTF8.GetString(Algoritmo().CreateDecryptor().TransformFinalBlock(dados, 0, dados.Length))
        Catch ex As Exception
            Return "ERRO"
        End Try
    End Function

End Class
