''' <summary>
''' The registration window: shows and saves the licensee's details and the product, registration
''' and activation codes kept by DbRegRegistry.
''' </summary>
Public Class FormRegistration

    ''' <summary>
    ''' Runs on first show. The key must be chosen and the 2.x details copied before any box is
    ''' filled from DbRegRegistry.
    ''' </summary>
    Private Sub FormRegistration_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Registered before loading translations, so GetString returns English text for these
        ' names instead of the bare name.
        LocalizationManager.AddString("Activated", "The product is activated.")
        LocalizationManager.AddString("NotActivated", "The product is not activated.")
        LocalizationManager.AddString("InvalidProductCode", "The product code is not valid.")
        LocalizationManager.AddString("RestartAsAdminFailed", "The program could not be restarted as administrator.")
        LocalizationManager.AddString("OpenWebPageFailed", "Open {0} in a web browser.")

        Dim culture As Globalization.CultureInfo = ConfigurationHelper.GetAppCulture()
        ' Looks in LocalizationManager.Path for a file named after the assembly, a dash and the
        ' culture, falling back from the full culture (fr-CA) to its language (fr).
        LocalizationManager.Load(My.Application.Info.AssemblyName & "-", culture)
        LocalizationManager.Load(Me)
        ' Help is looked up in the same folder as the language files.
        AppHelp.Load(LocalizationManager.Path, My.Application.Info.AssemblyName, culture)

        ' The key follows the version of the add-in assembly beside the program.
        Dim product As String = DbRegRegistry.ProductAndVersion.Split("\"c)(0)
        ' For example, Name\3.0 keeps Name and reads the version of Name.dll beside the program,
        ' or uses 3.0 if none can be read. Setting the property also chooses the key that later
        ' reads use.
        DbRegRegistry.ProductAndVersion = product & "\" & DbRegRegistry.GetAssemblyVersion(product & ".dll", "3.0")
        ' Runs after the version is fixed, so 2.x details land in the current key and appear in
        ' the boxes below. Values already in that key are not overwritten.
        DbRegRegistry.CopyRegInfo2x()

        ' RestartAsAdmin starts the elevated instance with /allusers.
        Dim parser As New CommandLineParser(My.Application.CommandLineArgs.ToArray())
        If parser.HasOption("allusers") Then DbRegRegistry.SetAllUsers()

        txtFirstName.Text = DbRegRegistry.FirstName
        txtLastName.Text = DbRegRegistry.LastName
        txtEmail.Text = DbRegRegistry.email
        txtCompany.Text = DbRegRegistry.Company
        txtCountry.Text = DbRegRegistry.Country
        txtState.Text = DbRegRegistry.State
        cboRole.SelectedIndex = DbRegRegistry.Role
        ' Subscribe reads as 1 when no value is stored, so a new user starts with the box checked.
        chkSubscribe.Checked = (DbRegRegistry.Subscribe = 1)
        txtProductCode.Text = DbRegRegistry.ProductCode
        txtRegistrationCode.Text = DbRegRegistry.RegistrationCode
        txtActivationCode.Text = DbRegRegistry.ActivationCode
        ShowStatus(Nothing)
    End Sub

    ''' <summary>
    ''' Saves every box first, because the registration code below is built from the Licensee that
    ''' the saved names form.
    ''' </summary>
    Private Sub btnRegister_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRegister.Click
        DbRegRegistry.FirstName = txtFirstName.Text
        DbRegRegistry.LastName = txtLastName.Text
        DbRegRegistry.email = txtEmail.Text
        DbRegRegistry.Company = txtCompany.Text
        DbRegRegistry.Country = txtCountry.Text
        DbRegRegistry.State = txtState.Text
        DbRegRegistry.Role = cboRole.SelectedIndex
        DbRegRegistry.Subscribe = If(chkSubscribe.Checked, 1, 0)
        DbRegRegistry.ProductCode = txtProductCode.Text
        DbRegRegistry.ActivationCode = txtActivationCode.Text

        Dim message As String = Nothing
        Dim productCode As New PCode(txtProductCode.Text)
        ' Both checks are needed: a code can pass its checksum and still fail VerifyCode.
        If productCode.IsCrcOk AndAlso productCode.VerifyCode() Then
            DbRegRegistry.RegistrationCode = RCode.Code(txtProductCode.Text, DbRegRegistry.Licensee)
        Else
            ' Nothing deletes the stored value, so an old registration code does not outlive an
            ' invalid product code.
            DbRegRegistry.RegistrationCode = Nothing
            message = LocalizationManager.GetString("InvalidProductCode")
        End If

        ' Reads follow the key that now holds both codes.
        DbRegRegistry.ProductAndVersion = DbRegRegistry.ProductAndVersion
        txtRegistrationCode.Text = DbRegRegistry.RegistrationCode
        ShowStatus(message)

        ' When already elevated, the details are copied to the machine key here. Otherwise the
        ' /allusers instance does it in its Load.
        If chkAllUsers.Checked Then
            If AdminHelper.IsRunAsAdmin() Then
                DbRegRegistry.SetAllUsers()
            ElseIf Not AdminHelper.RestartAsAdmin("/allusers") Then
                ' ShowStatus rewrites the whole label, so this replaces any invalid-code message
                ' shown just before.
                ShowStatus(LocalizationManager.GetString("RestartAsAdminFailed"))
            End If
        End If
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnHelp.Click
        AppHelp.ShowHelp(Me, HelpNavigator.TableOfContents, Nothing)
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub lnkWebsite_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkWebsite.LinkClicked
        If Not DbWebPages.OpenWebPage("") Then
            ' Without a browser, the site address is shown so the user can open it by hand.
            lblStatus.Text = LocalizationManager.GetString("OpenWebPageFailed", DbWebPages.GetWebsiteUrl())
        End If
    End Sub

    ''' <summary>
    ''' Shows whether the product is activated, followed by the message if there is one.
    ''' </summary>
    Private Sub ShowStatus(ByVal message As String)
        ' Takes no arguments, so it judges the codes DbRegRegistry holds rather than the text in
        ' the boxes.
        If DbRegRegistry.IsCodeOK() Then
            lblStatus.Text = LocalizationManager.GetString("Activated")
        Else
            lblStatus.Text = LocalizationManager.GetString("NotActivated")
        End If
        ' Null and empty both mean no message; any other message is appended after a space.
        If Not String.IsNullOrEmpty(message) Then lblStatus.Text &= " " & message
    End Sub

End Class
