Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Reversible encryption of the passwords kept in settings and config files, so that they are
''' not stored as plain text.
''' </summary>
Public Class Crypto

    Private Shared ReadOnly Salt As Byte() = Encoding.ASCII.GetBytes("NtfsPermissionsReporter")

    Private Shared Function CreateAlgorithm() As SymmetricAlgorithm
        Dim Algorithm As Aes = Aes.Create()
        Using KeySource As New Rfc2898DeriveBytes("Prinovan.NtfsPermissions.Crypto", Salt, 1000)
            Algorithm.Key = KeySource.GetBytes(32)
            Algorithm.IV = KeySource.GetBytes(16)
        End Using
        Return Algorithm
    End Function

    ''' <summary>
    ''' Returns the Base64 form of the encrypted text; Nothing or "" gives "".
    ''' </summary>
    Public Shared Function EncryptString(PlainText As String) As String
        If String.IsNullOrEmpty(PlainText) Then Return String.Empty
        Using Algorithm = CreateAlgorithm(), Encryptor = Algorithm.CreateEncryptor()
            Dim Data As Byte() = Encoding.UTF8.GetBytes(PlainText)
            Return Convert.ToBase64String(Encryptor.TransformFinalBlock(Data, 0, Data.Length))
        End Using
    End Function

    ''' <summary>
    ''' Reverses EncryptString; Nothing or "" gives "".
    ''' </summary>
    Public Shared Function DecryptString(EncryptedText As String) As String
        If String.IsNullOrEmpty(EncryptedText) Then Return String.Empty
        Using Algorithm = CreateAlgorithm(), Decryptor = Algorithm.CreateDecryptor()
            Dim Data As Byte() = Convert.FromBase64String(EncryptedText)
            Return Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(Data, 0, Data.Length))
        End Using
    End Function

End Class
