Imports System.Security.Cryptography
Imports System.Text

''' <summary>AES in MariaDB's form (AES_ENCRYPT: AES-128-ECB, PKCS7, key XOR-folded into 16 bytes), as Base64 text,
''' so that values written here and by AES_ENCRYPT/TO_BASE64 in clsSQL read back through either side.</summary>
Public Class clsOther
    Public Function AES_Encrypt(ByVal psText As String, ByVal psKey As String) As String
        Dim bText As Byte() = Encoding.UTF8.GetBytes(psText)
        Return Convert.ToBase64String(aesKey(psKey).CreateEncryptor().TransformFinalBlock(bText, 0, bText.Length))
    End Function

    Public Function AES_Decrypt(ByVal psText As String, ByVal psKey As String) As String
        If psText = "" Then Return ""
        Dim bText As Byte() = Convert.FromBase64String(psText)
        Return Encoding.UTF8.GetString(aesKey(psKey).CreateDecryptor().TransformFinalBlock(bText, 0, bText.Length))
    End Function

    Private Function aesKey(ByVal psKey As String) As Aes
        Dim bKey(15) As Byte
        Dim bRaw As Byte() = Encoding.UTF8.GetBytes(psKey)
        For i As Integer = 0 To bRaw.Length - 1
            bKey(i Mod 16) = bKey(i Mod 16) Xor bRaw(i)
        Next
        Dim oAes As Aes = Aes.Create()
        oAes.Mode = CipherMode.ECB
        oAes.Padding = PaddingMode.PKCS7
        oAes.Key = bKey
        Return oAes
    End Function
End Class
