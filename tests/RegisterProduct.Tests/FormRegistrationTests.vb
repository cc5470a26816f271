Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The registration window as the program starts it, against the real registry keys, which each
''' test removes before and after it runs.
''' </summary>
Public Class FormRegistrationTests
    Implements IDisposable

    ''' <summary>
    ''' The 3.0 keys that reads and writes use, and the 2.0 user key that CopyRegInfo2x copies from.
    ''' </summary>
    Friend Const UserKey As String = "HKEY_CURRENT_USER\Software\Galtario\SaveToDB\3.0\Registration"
    Friend Const MachineKey As String = "HKEY_LOCAL_MACHINE\Software\Galtario\SaveToDB\3.0\Registration"
    Friend Const User2xKey As String = "HKEY_CURRENT_USER\Software\Galtario\SaveToDB\2.0\Registration"

    Public Sub New()
        DeleteKeys()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteKeys()
    End Sub

    ''' <summary>
    ''' Removes the whole tree holding all three keys in both hives. False keeps a missing tree from
    ''' throwing.
    ''' </summary>
    Friend Shared Sub DeleteKeys()
        Registry.CurrentUser.DeleteSubKeyTree("Software\Galtario", False)
        Registry.LocalMachine.DeleteSubKeyTree("Software\Galtario", False)
    End Sub

    ''' <summary>
    ''' Show raises Load, so the form reads the registry as it does when the program starts.
    ''' </summary>
    Private Shared Function ShowForm() As FormRegistration
        Dim form As New FormRegistration()
        form.Show()
        Return form
    End Function

    <Fact>
    Public Sub StartFillsTheBoxesAndCopiesA2xRegistration()
        Registry.SetValue(User2xKey, "FirstName", "Ada")
        Registry.SetValue(User2xKey, "Company", "Engines")
        Registry.SetValue(User2xKey, "ProductCode", "PC-1")
        ' Role is stored as a number and becomes the list index.
        Registry.SetValue(User2xKey, "Role", 2)
        Using form = ShowForm()
            Assert.Equal("Ada", form.txtFirstName.Text)
            Assert.Equal("Engines", form.txtCompany.Text)
            Assert.Equal("PC-1", form.txtProductCode.Text)
            Assert.Equal(2, form.cboRole.SelectedIndex)
            ' No Subscribe value exists, yet the box is checked, because an unset value reads as
            ' 1.
            Assert.True(form.chkSubscribe.Checked)
        End Using
        ' The 2.0 details remain copied into the 3.0 key after the form is gone.
        Assert.Equal("Ada", Registry.GetValue(UserKey, "FirstName", Nothing))
    End Sub

    <Fact>
    Public Sub RegisterSavesTheDetailsAndAnEmptyBoxDeletesItsValue()
        Using form = ShowForm()
            form.txtFirstName.Text = "Ada"
            form.txtLastName.Text = "Lovelace"
            form.txtEmail.Text = "ada@example.com"
            form.txtCompany.Text = "Engines"
            form.txtCountry.Text = "UK"
            form.txtState.Text = "London"
            form.cboRole.SelectedIndex = 1
            form.chkSubscribe.Checked = False
            form.btnRegister.PerformClick()
            Assert.Equal("Lovelace", Registry.GetValue(UserKey, "LastName", Nothing))
            Assert.Equal("London", Registry.GetValue(UserKey, "State", Nothing))
            Assert.Equal(1, Registry.GetValue(UserKey, "Role", Nothing))
            ' Role and Subscribe are stored as integers, not as text.
            Assert.Equal(0, Registry.GetValue(UserKey, "Subscribe", Nothing))

            ' A box holding only white space counts as empty, so its value is deleted while the
            ' others stay.
            form.txtCompany.Text = " "
            form.btnRegister.PerformClick()
            Assert.Null(Registry.GetValue(UserKey, "Company", Nothing))
            Assert.Equal("ada@example.com", Registry.GetValue(UserKey, "Email", Nothing))
        End Using
    End Sub

    ''' <summary>
    ''' Both an empty code and a code that fails VerifyCode must clear the registration code.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("2346-789BC-DFGHJ-KMPQR")>
    Public Sub AnInvalidProductCodeGivesNoRegistrationCode(productCode As String)
        ' A stored code that the click must remove.
        Registry.SetValue(UserKey, "RegistrationCode", "00000-00000-00000-00000-000")
        Using form = ShowForm()
            form.txtFirstName.Text = "Ada"
            form.txtProductCode.Text = productCode
            form.btnRegister.PerformClick()
            Assert.Equal("", form.txtRegistrationCode.Text)
            ' The invalid-code message follows the activation state in the status label.
            Assert.Contains("not valid", form.lblStatus.Text)
        End Using
        Assert.Null(Registry.GetValue(UserKey, "RegistrationCode", Nothing))
    End Sub

    <Fact>
    Public Sub AMadeUpActivationCodeLeavesTheProductNotActivated()
        Registry.SetValue(UserKey, "FirstName", "Ada")
        Registry.SetValue(UserKey, "ProductCode", "2346-789BC-DFGHJ-KMPQR")
        Registry.SetValue(UserKey, "RegistrationCode", "00100-00000-00000-00000-000")
        Registry.SetValue(UserKey, "ActivationCode", "AAAA")
        Using form = ShowForm()
            Assert.Equal("AAAA", form.txtActivationCode.Text)
            ' No message follows, so the label shows only the state.
            Assert.Equal("The product is not activated.", form.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub RegisterForAllUsersWritesTheMachineKey()
        ' Root counts as administrator under Mono; anyone else would restart the program.
        If Not AdminHelper.IsRunAsAdmin() Then Return
        ' As administrator, the click copies to the machine key directly instead of restarting.
        Using form = ShowForm()
            form.txtFirstName.Text = "Ada"
            form.txtActivationCode.Text = "AAAA"
            form.chkAllUsers.Checked = True
            form.btnRegister.PerformClick()
        End Using
        Assert.Equal("Ada", Registry.GetValue(MachineKey, "FirstName", Nothing))
        Assert.Equal("AAAA", Registry.GetValue(MachineKey, "ActivationCode", Nothing))
    End Sub

    <Fact>
    Public Sub TheWebsiteLinkWithNoBrowserShowsTheSiteAddress()
        Using form = ShowForm()
            ' The handler is private, so it is invoked by reflection. It does not use its event
            ' arguments, which allows Nothing.
            GetType(FormRegistration).GetMethod("lnkWebsite_LinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance) _
                .Invoke(form, New Object() {form.lnkWebsite, Nothing})
            Assert.Contains(DbWebPages.GetWebsiteUrl(), form.lblStatus.Text)
        End Using
    End Sub

End Class
