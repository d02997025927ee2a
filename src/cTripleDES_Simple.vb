''' <summary>
''' Wraps cTripleDES so callers can encrypt or decrypt a string in one call, and returns "" whenever
''' an error is raised. SimpleEncrypt and SimpleDecrypt use the alphanumeric form. The URL-safe pair
''' puts an optional expiry and a "|" in front of the data before encrypting. It emits Base64 with
''' "+", "/" and "=" swapped for characters that survive in a URL, checks that each ciphertext
''' decrypts back, and otherwise retries with a growing random letter salt in front of the
''' passphrase. The result is "salt|cipher". SimpleDecrypt_URLSafe splits on the first "|", rebuilds
''' the key from salt plus passphrase, then splits the plaintext on its first "|" to test the
''' expiry.
''' </summary>
Module cTripleDES_Simple

    Friend Function SimpleEncrypt(ByVal Data As String, ByVal Passphrase As String) As String
        ' Any error jumps to L0, so the caller gets "" instead of an exception; L0 is reached only
        ' through that jump.
        On Error GoTo L0
        Dim T3 As New cTripleDES(Passphrase)
        Return T3.EncryptToAlphaNum(Data)
L0:
        Return ""
    End Function

    Friend Function SimpleDecrypt(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim T3 As New cTripleDES(Passphrase)
        Return T3.DecryptFrAlphaNum(Data)
L0:
        Return ""
    End Function

    Friend Function SimpleEncrypt_URLSafe(ByVal Data As String, ByVal Passphrase As String, Optional ByVal ExpiresAfter As Date = Nothing) As String
        On Error GoTo L0
        Dim T3 As New cTripleDES(Passphrase)
        Dim EncData As String = ""

        ' A Date parameter left at Nothing holds Date.MinValue, so the default means no expiry.
        ' The "|" is added in both branches so the decrypt side can always split at the first
        ' pipe, even when the expiry part is empty.
        If ExpiresAfter <> Nothing Then
            Data = Format(ExpiresAfter, "d MMM yyyy HH:mm:ss") & "|" & Data
        Else
            Data = "|" & Data
        End If

        Dim tmpSalt As String = ""
        ' The first pass uses an empty salt. Each pass that fails its round trip appends one
        ' random letter, so after two failures the key is prefixed with something like "qT". There
        ' are at most 51 attempts.
        For i As Integer = 0 To 50
            EncData = _SimpleEncryptInt(Data, tmpSalt & Passphrase)
            If Len(EncData) > 0 Then
                Exit For
            End If
            tmpSalt = tmpSalt & _GetRndAlphabet()
        Next
        Return tmpSalt & "|" & EncData
L0:
        Return ""
    End Function

    Private Function _SimpleEncryptInt(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim T3 As New cTripleDES(Passphrase)
        Dim EncData As String = MakeURLSafe(T3.EncryptToB64(Data))
        ' Keeps the ciphertext only if decrypting it with the same key gives back the exact input.
        If T3.DecryptFrB64(ReverseURLSafe(EncData)) = Data Then
            Return EncData
        Else
            Return ""
        End If
L0:
        Return ""
    End Function

    Private Function _SimpleDecryptInt(ByVal EncStr As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim T3 As New cTripleDES(Passphrase)

        Return T3.DecryptFrB64(ReverseURLSafe(EncStr))
L0:
        Return ""
    End Function

    Private Function _GetRndAlphabet() As String
        Dim rchars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim rbytes(3) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            rng.GetBytes(rbytes)
        End Using
        ' Four random bytes become a UInt32 taken modulo 52. For example, 100 Mod 52 = 48, which
        ' picks rchars(48) = "W".
        Return rchars(CInt(BitConverter.ToUInt32(rbytes, 0) Mod CUInt(rchars.Length)))
    End Function

    Friend Function SimpleDecrypt_URLSafe(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        Dim tmpPos As Integer
        Dim DecData As String
        Dim tSalt As String
        Dim tEnd As Integer
        Dim tExpiresOn As String
        Dim tData As String

        ' With no "|" in the input, InStr returns 0, Left gets -1 and raises an error, so the
        ' result is "".
        tmpPos = InStr(Data, "|")
        tSalt = Left(Data, tmpPos - 1)
        Data = Mid(Data, tmpPos + 1)

        Dim T3 As New cTripleDES(tSalt & Passphrase)
        DecData = T3.DecryptFrB64(ReverseURLSafe(Data))

        tEnd = InStr(DecData, "|")
        tExpiresOn = Left(DecData, tEnd - 1)
        tData = Mid(DecData, tEnd + 1)

        ' A stored expiry that IsDate cannot parse, or one earlier than Now, yields ""; data
        ' stored without an expiry is returned unchecked.
        If Len(tExpiresOn) > 0 Then
            If IsDate(tExpiresOn) Then
                If Now <= CDate(tExpiresOn) Then
                    Return tData
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Else
            Return tData
        End If
L0:
        Return ""
    End Function

    Private Function MakeURLSafe(Base64 As String) As String
        ' None of "-", "_" or "*" occurs in standard Base64, so ReverseURLSafe restores the
        ' original exactly.
        Return Replace(Replace(Replace(Base64, "+", "-"), "/", "_"), "=", "*")
    End Function

    Private Function ReverseURLSafe(URLSafeBase64 As String) As String
        Return Replace(Replace(Replace(URLSafeBase64, "-", "+"), "_", "/"), "*", "=")
    End Function

End Module
