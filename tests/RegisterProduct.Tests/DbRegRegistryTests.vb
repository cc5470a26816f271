Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' DbRegRegistry against the real registry keys (the machine key needs root), which each test
''' removes before and after it runs.
''' </summary>
Public Class DbRegRegistryTests
    Implements IDisposable

    ''' <summary>
    ''' Shares the key paths with FormRegistrationTests, so both classes clear the same tree.
    ''' </summary>
    Private Const UserKey As String = FormRegistrationTests.UserKey
    Private Const MachineKey As String = FormRegistrationTests.MachineKey

    Public Sub New()
        FormRegistrationTests.DeleteKeys()
        ' The property is shared and the form's Load rewrites it from the add-in's version, so
        ' each test resets it.
        DbRegRegistry.ProductAndVersion = "SaveToDB\3.0"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FormRegistrationTests.DeleteKeys()
    End Sub

    ''' <summary>
    ''' Writes a name with both codes, which makes the key one that reads can come from.
    ''' </summary>
    Private Shared Sub WriteCodes(ByVal key As String, ByVal firstName As String)
        Registry.SetValue(key, "FirstName", firstName)
        Registry.SetValue(key, "RegistrationCode", "R")
        Registry.SetValue(key, "ActivationCode", "A")
    End Sub

    <Fact>
    Public Sub ReadsComeFromTheKeyThatHoldsBothCodesTheUserKeyFirst()
        Registry.SetValue(UserKey, "FirstName", "User")
        Registry.SetValue(UserKey, "RegistrationCode", "R")
        WriteCodes(MachineKey, "Machine")
        ' Assigning the property again makes the key choice again. With only RegistrationCode in
        ' the user key, the machine key, which holds both codes, is read.
        DbRegRegistry.ProductAndVersion = "SaveToDB\3.0"
        Assert.Equal("Machine", DbRegRegistry.FirstName)

        Registry.SetValue(UserKey, "ActivationCode", "A")
        ' Once the user key also holds both codes, it wins.
        DbRegRegistry.ProductAndVersion = "SaveToDB\3.0"
        Assert.Equal("User", DbRegRegistry.FirstName)

        FormRegistrationTests.DeleteKeys()
        Registry.SetValue(UserKey, "FirstName", "User")
        Registry.SetValue(MachineKey, "FirstName", "Machine")
        ' When neither key holds both codes, reads come from the user key.
        DbRegRegistry.ProductAndVersion = "SaveToDB\3.0"
        Assert.Equal("User", DbRegRegistry.FirstName)
    End Sub

    <Fact>
    Public Sub CopyRegInfo2xCopiesOnceAndNeverOverwrites()
        Registry.SetValue(FormRegistrationTests.User2xKey, "FirstName", "Ada")
        Registry.SetValue(FormRegistrationTests.User2xKey, "LastName", "Lovelace")
        Registry.SetValue(FormRegistrationTests.User2xKey, "ActivationCode", "A2")
        ' Every value is copied, the activation code included.
        DbRegRegistry.CopyRegInfo2x()
        Assert.Equal("Lovelace", Registry.GetValue(UserKey, "LastName", Nothing))
        Assert.Equal("A2", Registry.GetValue(UserKey, "ActivationCode", Nothing))
        Assert.Equal("Lovelace", DbRegRegistry.LastName)

        Registry.SetValue(FormRegistrationTests.User2xKey, "Company", "Engines")
        Registry.SetValue(UserKey, "LastName", "Byron")
        ' A second call copies nothing: the 3.0 LastName stays and the new 2.0 Company does not
        ' arrive.
        DbRegRegistry.CopyRegInfo2x()
        Assert.Equal("Byron", DbRegRegistry.LastName)
        ' An unset Company reads as an empty string, not Nothing.
        Assert.Equal("", DbRegRegistry.Company)
    End Sub

    <Fact>
    Public Sub SetAllUsersCopiesTheDetailsToTheMachineKey()
        WriteCodes(UserKey, "Ada")
        Registry.SetValue(MachineKey, "Company", "Old")
        ' The machine key is rewritten from the user key, so Company, which only the machine key
        ' held, is removed.
        DbRegRegistry.SetAllUsers()
        Assert.Equal("Ada", Registry.GetValue(MachineKey, "FirstName", Nothing))
        Assert.Equal("A", Registry.GetValue(MachineKey, "ActivationCode", Nothing))
        Assert.Null(Registry.GetValue(MachineKey, "Company", Nothing))
        ' Writes still go to the user key afterwards.
        DbRegRegistry.FirstName = "Bob"
        Assert.Equal("Bob", Registry.GetValue(UserKey, "FirstName", Nothing))
    End Sub

    <Fact>
    Public Sub LicenseeJoinsTheNamesAndCompany()
        Registry.SetValue(UserKey, "FirstName", "Ada")
        Registry.SetValue(UserKey, "LastName", "Lovelace")
        ' Licensee is first name, space, last name, space, company, so with no company it ends in
        ' a space.
        Assert.Equal("Ada Lovelace ", DbRegRegistry.Licensee)
        DbRegRegistry.Company = "  Engines "
        ' The company is trimmed: "  Engines " adds just "Engines".
        Assert.Equal("Ada Lovelace Engines", DbRegRegistry.Licensee)
    End Sub

    <Fact>
    Public Sub GetAssemblyVersionLooksBesideTheProgramAndFallsBackToTheDefault()
        ' The version comes back as major.minor. A missing file gives Nothing, or the default when
        ' one is given.
        Assert.Equal("1.0", DbRegRegistry.GetAssemblyVersion("RegisterProduct.exe"))
        Assert.Null(DbRegRegistry.GetAssemblyVersion("Missing.dll"))
        Assert.Equal("3.0", DbRegRegistry.GetAssemblyVersion("Missing.dll", "3.0"))
    End Sub

End Class
