Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Reversible encryption of short strings (user passwords, the settings file's password):
''' AES of the UTF-8 text, written as Base64. A password of 20 characters gives 44 characters.
''' </summary>
Public Class Encryptor

    Private Shared ReadOnly m_abKey As Byte() = Encoding.ASCII.GetBytes("VSD-DataLayer-Key-2006-Garments!")
    Private Shared ReadOnly m_abIV As Byte() = Encoding.ASCII.GetBytes("VSD-Garments-IV!")

    Public Function Encrypt(ByVal asText As String) As String
        Using loAes As Aes = Aes.Create()
            Dim loEnc As ICryptoTransform = loAes.CreateEncryptor(m_abKey, m_abIV)
            Dim abIn As Byte() = Encoding.UTF8.GetBytes(asText)
            Return Convert.ToBase64String(loEnc.TransformFinalBlock(abIn, 0, abIn.Length))
        End Using
    End Function

    Public Function Decrypt(ByVal asText As String) As String
        Using loAes As Aes = Aes.Create()
            Dim loDec As ICryptoTransform = loAes.CreateDecryptor(m_abKey, m_abIV)
            Dim abIn As Byte() = Convert.FromBase64String(asText)
            Return Encoding.UTF8.GetString(loDec.TransformFinalBlock(abIn, 0, abIn.Length))
        End Using
    End Function

End Class
