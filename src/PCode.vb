' Parses and checks a product code. After dashes are removed it must be 18 characters, split into
' a product number, two keys and a checksum, each in a 24-symbol positional encoding. The
' constructor runs the parse and records whether the checksum matched. VerifyCode then checks that
' the second key is derived from the first key and the product via SHA-1. RCode reads Product and
' Key to build and check registration codes.
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports System.ComponentModel

Friend Class PCode

    Private _Product As Byte
    Private _Key1 As UInt32
    Private _Key2 As UInt32
    Private _CRC As Byte
    Private _IsCrcOk As Boolean

    Friend Sub New(ByVal value As String)
        _IsCrcOk = ParseCode(value)
    End Sub

    Friend ReadOnly Property IsCrcOk() As Boolean
        Get
            Return _IsCrcOk
        End Get
    End Property

    Friend ReadOnly Property Product() As Byte
        Get
            Return _Product
        End Get
    End Property

    Friend ReadOnly Property Key() As UInt32
        Get
            Return _Key1
        End Get
    End Property

    ''' <summary>
    ''' Layout after removing dashes: characters 0–1 are the product, 2–8 the first key, 9–15 the
    ''' second key and 16–17 the checksum. A value too large for its field, such as a product over
    ''' 255, throws and makes the code invalid.
    ''' </summary>
    Private Function ParseCode(ByVal code As String) As Boolean
        If String.IsNullOrEmpty(Trim(code)) Then Return False
        code = code.Replace("-", "")
        If code.Length <> 18 Then Return False
        Try
            _Product = Base32ToDec(code.Substring(0, 2))
            _Key1 = Base32ToDec(code.Substring(2, 7))
            _Key2 = Base32ToDec(code.Substring(9, 7))
            _CRC = Base32ToDec(code.Substring(16, 2))
            Return _CRC = CalcCRC(code)
        Catch ex As ArgumentException
        Catch ex As OverflowException
        Catch ex As NullReferenceException
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fails at once if the checksum was wrong. Otherwise it hashes the 4 key bytes followed by the
    ''' product byte, reads hash bytes 1–4 as a UInt32 and compares that with the second key.
    ''' </summary>
    Friend Function VerifyCode() As Boolean
        If Not _IsCrcOk Then Return False
        Dim bytes() As Byte = BitConverter.GetBytes(_Key1)
        ReDim Preserve bytes(4)
        bytes(4) = _Product
        Dim sha1 As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
        Try
            Dim hash() As Byte = sha1.ComputeHash(bytes)
            If BitConverter.ToUInt32(hash, 1) <> _Key2 Then Return False
        Finally
            sha1.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' XOR of the ASCII bytes of every character except the last two, so the checksum covers the
    ''' product and both keys.
    ''' </summary>
    Private Shared Function CalcCRC(ByVal value As String) As Byte
        Dim crc As Byte = 0
        If value Is Nothing Then Return crc
        Dim arr() As Byte = System.Text.Encoding.ASCII.GetBytes(value.Substring(0, value.Length - 2).Replace("-", ""))
        For i As Integer = 0 To arr.Length - 1
            crc = crc Xor arr(i)
        Next i
        Return crc
    End Function

    ''' <summary>
    ''' Positional conversion whose base is the alphabet length, each digit being its index in the
    ''' alphabet. For example, "34" gives 1*24+2 = 26.
    ''' </summary>
    Private Shared Function Base32ToDec(ByVal value As String) As UInt32
        Const ALP As String = "2346789BCDFGHJKMPQRTVWXY"
        Dim res As UInt32 = 0
        For i As Integer = 0 To value.Length - 1
            res = res * ALP.Length
            res += ALP.IndexOf(value(i))
        Next i
        Return res
    End Function

End Class
