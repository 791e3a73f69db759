Imports System.Security.Cryptography
Imports System.Text

Namespace Global.ALTEVIA
''' <summary>
''' Encrypts settings keyed by a site name: AES-CBC with a random IV, sealed with HMAC-SHA256, both
''' keys derived from the site name. A value that does not decrypt gives "" and the reason in err.
''' </summary>
Public Class SolvoTra
    ''' <summary>
    ''' A fixed salt makes the same site name derive the same keys on every run and machine, which
    ''' stored values need in order to decrypt later.
    ''' </summary>
    Private Shared ReadOnly Salt As Byte() = Encoding.UTF8.GetBytes("CodeEx.SolvoTra")

    ''' <summary>
    ''' PBKDF2 with 1000 iterations gives 64 bytes: the first 32 are the AES-256 key and the last 32
    ''' are the HMAC key. A Nothing site is treated as empty text.
    ''' </summary>
    Private Shared Function Keys(site As String) As Byte()
        Using kdf As New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(If(site, "")), Salt, 1000)
            Return kdf.GetBytes(64)
        End Using
    End Function

    ''' <summary>
    ''' The result is the 16-byte IV, then the ciphertext, then a 32-byte HMAC over both; on any
    ''' exception err gets the message and Nothing is returned.
    ''' </summary>
    Public Shared Function EncryptAsByte(text As String, ByRef err As String, site As String) As Byte()
        Try
            Dim k = Keys(site)
            Using aes As Aes = Aes.Create()
                aes.Key = k.Take(32).ToArray()
                aes.GenerateIV()
                Dim plain = Encoding.UTF8.GetBytes(If(text, ""))
                Dim body = aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray()
                Using mac As New HMACSHA256(k.Skip(32).ToArray())
                    Return body.Concat(mac.ComputeHash(body)).ToArray()
                End Using
            End Using
        Catch ex As Exception
            err = ex.Message
            Return Nothing
        End Try
    End Function

    Public Shared Function DecryptasString(data As Byte(), ByRef err As String, site As String) As String
        ' 48 is the 16-byte IV plus the 32-byte MAC, the least that can be split into parts; a
        ' Nothing or shorter value is rejected before any keys are derived.
        If data Is Nothing OrElse data.Length < 48 Then
            err = "The value is too short to be encrypted text."
            Return ""
        End If
        Dim k = Keys(site)
        Dim body = data.Take(data.Length - 32).ToArray()
        Using mac As New HMACSHA256(k.Skip(32).ToArray())
            ' The MAC is checked before decrypting, so a wrong site name or altered bytes gives
            ' this message instead of a padding error.
            If Not mac.ComputeHash(body).SequenceEqual(data.Skip(body.Length)) Then
                err = "The value was not encrypted with this site name."
                Return ""
            End If
        End Using
        Try
            Using aes As Aes = Aes.Create()
                aes.Key = k.Take(32).ToArray()
                aes.IV = body.Take(16).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(body, 16, body.Length - 16))
            End Using
        Catch ex As Exception
            err = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>A value stored as text holds the encrypted bytes in Base64.</summary>
    Public Shared Function DecryptasString(data As String, ByRef err As String, site As String) As String
        Try
            ' Text that is not valid Base64 gives "" with the FormatException message in err.
            Return DecryptasString(Convert.FromBase64String(If(data, "")), err, site)
        Catch ex As FormatException
            err = ex.Message
            Return ""
        End Try
    End Function
End Class
End Namespace
