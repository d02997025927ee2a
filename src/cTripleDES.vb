Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' TripleDES with key and IV derived from a passphrase and a salt (PBKDF2). Cipher text comes as
''' hexadecimal (letters and digits only, for IDs in URLs) or as Base64.
''' </summary>
Public Class cTripleDES
    ''' <summary>
    ''' Key and IV stay fixed for the instance, so the same text, passphrase and salt always give
    ''' the same cipher text.
    ''' </summary>
    Private ReadOnly _key() As Byte
    Private ReadOnly _iv() As Byte

    Public Sub New(Passphrase As String)
        Me.New(Passphrase, "")
    End Sub

    ''' <summary>
    ''' SHA-256 turns any salt, even an empty one, into 32 bytes, which meets Rfc2898DeriveBytes'
    ''' minimum of 8 salt bytes.
    ''' </summary>
    Public Sub New(Passphrase As String, Salt As String)
        Dim saltBytes() As Byte
        Using sha As SHA256 = SHA256.Create()
            saltBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(Salt))
        End Using
        Using kdf As New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(Passphrase), saltBytes, 1000)
            ' The key is the first 24 bytes of one PBKDF2 stream and the IV the next 8, so
            ' swapping these calls changes every cipher text.
            _key = kdf.GetBytes(24)
            _iv = kdf.GetBytes(8)
        End Using
    End Sub

    Private Function Transform(Data() As Byte, Encrypt As Boolean) As Byte()
        Using des As TripleDES = TripleDES.Create()
            Using t As ICryptoTransform = IIf(Encrypt, des.CreateEncryptor(_key, _iv), des.CreateDecryptor(_key, _iv))
                Return t.TransformFinalBlock(Data, 0, Data.Length)
            End Using
        End Using
    End Function

    Public Function EncryptToB64(Data As String) As String
        Return Convert.ToBase64String(Transform(Encoding.UTF8.GetBytes(Data), True))
    End Function

    Public Function DecryptFrB64(Cipher As String) As String
        Return Encoding.UTF8.GetString(Transform(Convert.FromBase64String(Cipher), False))
    End Function

    Public Function EncryptToAlphaNum(Data As String) As String
        ' A 5-byte input is padded to one 8-byte block and becomes 16 hex digits once the dashes
        ' are removed.
        Return BitConverter.ToString(Transform(Encoding.UTF8.GetBytes(Data), True)).Replace("-", "")
    End Function

    Public Function DecryptFrAlphaNum(Cipher As String) As String
        ' Each pair of hex digits gives one byte, and an odd last character is ignored.
        Dim b(Len(Cipher) \ 2 - 1) As Byte
        For i As Integer = 0 To b.Length - 1
            b(i) = Convert.ToByte(Cipher.Substring(i * 2, 2), 16)
        Next
        Return Encoding.UTF8.GetString(Transform(b, False))
    End Function
End Class
