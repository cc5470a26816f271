Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' PCode, RCode and ACode with made-up codes only: none of them passes VerifyCode or ACode.Verify.
''' </summary>
Public Class CodeTests

    ''' <summary>
    ''' Used only where the shape of a derived code matters, since it never verifies.
    ''' </summary>
    Private Const MadeUpProductCode As String = "2346-789BC-DFGHJ-KMPQR"

    <Theory>
    <InlineData("2346-789BC")>
    <InlineData("2222-22222-22222-2233")>
    <InlineData("YY22-22222-22222-2222")>
    Public Sub AProductCodeOfTheWrongLengthOrChecksumIsRefused(ByVal code As String)
        ' A short code and codes with an altered first or last group all fail the checksum, and
        ' VerifyCode fails along with it.
        Dim product As New PCode(code)
        Assert.False(product.IsCrcOk)
        Assert.False(product.VerifyCode())
    End Sub

    <Fact>
    Public Sub AProductCodeWithAGoodChecksumMustStillVerify()
        ' This code passes the checksum yet VerifyCode refuses it, which is why the form requires
        ' both checks.
        Dim product As New PCode("2222-22222-22222-2222")
        Assert.True(product.IsCrcOk)
        Assert.False(product.VerifyCode())
    End Sub

    <Fact>
    Public Sub RegistrationCodeIsTwentyThreeDigitsInDashedGroups()
        ' A licensee with a trailing space, as Licensee gives when there is no company, still
        ' yields groups of 5, 5, 5, 5 and 3 digits.
        Assert.Matches(New Regex("^\d{5}-\d{5}-\d{5}-\d{5}-\d{3}$"), RCode.Code(MadeUpProductCode, "Ada Lovelace "))
    End Sub

    <Fact>
    Public Sub RCodeVerifyAcceptsTheExactCodeAndRefusesAnotherLicensee()
        Dim code As String = RCode.Code(MadeUpProductCode, "Ada Lovelace Engines")
        Assert.True(RCode.Verify(MadeUpProductCode, code, "Ada Lovelace Engines"))
        ' Verify recomputes the code, so a different licensee or a malformed code both give False.
        Assert.False(RCode.Verify(MadeUpProductCode, code, "Bob Lovelace Engines"))
        Assert.False(RCode.Verify(MadeUpProductCode, "12-34", "Ada Lovelace Engines"))
    End Sub

    <Fact>
    Public Sub ACodeVerifyRefusesMadeUpAndNonBase64Codes()
        Dim code As String = RCode.Code(MadeUpProductCode, "Ada Lovelace ")
        ' Base64 that decodes is still refused, and text that cannot be decoded gives False
        ' instead of throwing.
        Assert.False(ACode.Verify(code, Convert.ToBase64String(New Byte(127) {})))
        Assert.False(ACode.Verify(code, "not base64!"))
    End Sub

End Class
