Imports System.Security.Cryptography
Imports System.Text

'Encrypts the connection parts that travel in the mobile token and in the settings file; the text is hex so that
'it passes unchanged through a URL query
Public Class Encryption
    Private Shared ReadOnly _key As Byte() = New MD5CryptoServiceProvider().ComputeHash(Encoding.UTF8.GetBytes("BQClassLibrary.Encryption"))

    Public Shared Function EncryptData(ByVal pPlainText As String) As String
        Dim bytData() As Byte = Encoding.UTF8.GetBytes(If(pPlainText, String.Empty))
        Using objDES As New TripleDESCryptoServiceProvider With {.Key = _key, .Mode = CipherMode.ECB}
            Return BitConverter.ToString(objDES.CreateEncryptor().TransformFinalBlock(bytData, 0, bytData.Length)).Replace("-", "")
        End Using
    End Function

    Public Shared Function DecryptData(ByVal pEncryptedText As String) As String
        Dim bytData() As Byte = Enumerable.Range(0, pEncryptedText.Length \ 2).Select(Function(i) Convert.ToByte(pEncryptedText.Substring(i * 2, 2), 16)).ToArray()
        Using objDES As New TripleDESCryptoServiceProvider With {.Key = _key, .Mode = CipherMode.ECB}
            Return Encoding.UTF8.GetString(objDES.CreateDecryptor().TransformFinalBlock(bytData, 0, bytData.Length))
        End Using
    End Function
End Class
