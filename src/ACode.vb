Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Decides whether an activation code was signed, by whoever holds the matching private key, over a
''' given registration code; the private constructor leaves the shared Verify as the only entry
''' point.
''' </summary>
Friend NotInheritable Class ACode

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The activation code must be a Base64 PKCS#1 SHA-1 signature of the ASCII registration code
    ''' under the embedded public key. Any parse or crypto failure returns False.
    ''' </summary>
    Friend Shared Function Verify(ByVal regCode As String, ByVal actCode As String) As Boolean
        ' Holds only the modulus and exponent, so the provider built from it can check signatures
        ' but never create them.
        Const KEY As String = "<RSAKeyValue><Modulus>7o6uruuK/iBp1yv4PqXM6TgC6BwThrvW6mWrS73xcK4hmtRQiaKIPSyfDXc4blALHIyWivWSaLhfpxKLz281WJQpR0PJPZjEzOO0F8QHNhiHIo4te89Qi5egYowl5Y9rErKq/j28WBkjDw2VYt2s+mPYEI/tgN9NdpVyKZ9G1R8=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
        Try
            ' A null regCode throws ArgumentNullException, an ArgumentException, so it yields
            ' False.
            Dim b() As Byte = System.Text.Encoding.ASCII.GetBytes(regCode)
            Dim sha1 As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            Dim hash() As Byte
            Try
                hash = sha1.ComputeHash(b)
            Finally
                sha1.Dispose()
            End Try
            Using rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider
                rsa.FromXmlString(KEY)
                Dim deformatter As New RSAPKCS1SignatureDeformatter(rsa)
                ' Must name the algorithm used to produce the 20-byte hash above, or valid
                ' signatures fail.
                deformatter.SetHashAlgorithm("SHA1")
                ' Malformed Base64 throws FormatException, which is caught.
                Dim signature() As Byte = Convert.FromBase64String(actCode)
                Return deformatter.VerifySignature(hash, signature)
            End Using
        Catch ex As CryptographicException
        Catch ex As ArgumentException
        Catch ex As FormatException
        End Try
        ' Reached only after one of the caught exceptions.
        Return False
    End Function

End Class
