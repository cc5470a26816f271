' Stores and reads product registration details (name, company, codes, role) as values under a
' per-user or per-machine registry key, and checks that the stored codes are valid. Every property
' getter reads through GetValue from the key held in _GetKeyName, while every setter writes
' through SetValue to the key held in UserKeyName, so reads and writes can target different keys.
' Setting ProductAndVersion rebuilds both key paths and chooses the read key, so it belongs before
' any property is read. CopyRegInfo2x and SetAllUsers move data between keys by temporarily
' swapping the read or write key and restoring it in Finally.
Imports System.Globalization
Imports System.Reflection
Imports System.IO
Imports Microsoft.Win32

Friend NotInheritable Class DbRegRegistry

    ''' <summary>
    ''' Default product segment. The three key paths below are built from it at type initialization
    ''' and rebuilt by the ProductAndVersion setter.
    ''' </summary>
    Private Shared _ProductAndVersion As String = "SaveToDB\3.0"
    Private Shared _UserKeyName As String = _
        "HKEY_CURRENT_USER\Software\Galtario\" & _ProductAndVersion & "\Registration"
    Private Shared _MachineKeyName As String = _
        "HKEY_LOCAL_MACHINE\Software\Galtario\" & _ProductAndVersion & "\Registration"
    ''' <summary>
    ''' Key used for every read. It starts at the user key until ProductAndVersion picks one.
    ''' </summary>
    Private Shared _GetKeyName As String = _UserKeyName

    Private Sub New()
    End Sub

#Region "Product specific"

    Friend Shared Property ProductAndVersion() As String
        Get
            Return _ProductAndVersion
        End Get
        Set(ByVal value As String)
            _ProductAndVersion = value
            _UserKeyName = "HKEY_CURRENT_USER\Software\Galtario\" & _ProductAndVersion & _
                           "\Registration"
            _MachineKeyName = "HKEY_LOCAL_MACHINE\Software\Galtario\" & _ProductAndVersion & _
                              "\Registration"
            ' The read key becomes whichever key holds both a registration and an activation code,
            ' preferring the user key. If neither holds both, reads fall back to the user key.
            ' Registry.GetValue returns Nothing when the key itself is absent, so a missing key
            ' counts as lacking the codes.
            If Not Registry.GetValue(UserKeyName, "RegistrationCode", Nothing) Is Nothing AndAlso _
               Not Registry.GetValue(UserKeyName, "ActivationCode", Nothing) Is Nothing Then
                _GetKeyName = UserKeyName
            ElseIf Not Registry.GetValue(MachineKeyName, "RegistrationCode", Nothing) Is Nothing AndAlso _
                   Not Registry.GetValue(MachineKeyName, "ActivationCode", Nothing) Is Nothing Then
                _GetKeyName = MachineKeyName
            Else
                _GetKeyName = UserKeyName
            End If
        End Set
    End Property

    ''' <summary>
    ''' Write target for every setter. SetAllUsers points it at the machine key for the duration of
    ''' its copy.
    ''' </summary>
    Friend Shared Property UserKeyName() As String
        Get
            Return _UserKeyName
        End Get
        Set(ByVal value As String)
            _UserKeyName = value
        End Set
    End Property

    Friend Shared Property MachineKeyName() As String
        Get
            Return _MachineKeyName
        End Get
        Set(ByVal value As String)
            _MachineKeyName = value
        End Set
    End Property

    Private Shared Property GetKeyName() As String
        Get
            Return _GetKeyName
        End Get
        Set(ByVal value As String)
            _GetKeyName = value
        End Set
    End Property

    ''' <summary>
    ''' True only when the product, registration and activation codes are all non-empty and both
    ''' codes verify. The registration check uses Licensee, so changing the name or company fields
    ''' can make it fail.
    ''' </summary>
    Friend Shared Function IsCodeOK() As Boolean
        Dim productCode As String = DbRegRegistry.ProductCode
        Dim regCode As String = RegistrationCode
        Dim actCode As String = ActivationCode
        If String.IsNullOrEmpty(productCode) OrElse _
           String.IsNullOrEmpty(regCode) OrElse _
           String.IsNullOrEmpty(actCode) Then Return False
        If Not ACode.Verify(regCode, actCode) OrElse _
           Not RCode.Verify(productCode, regCode, Licensee) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Imports registration data from the older 2.0 user key, but only when the current read key
    ''' has no first name. It also returns without writing anything if the old key has no first
    ''' name.
    ''' </summary>
    Friend Shared Sub CopyRegInfo2x()
        If Not String.IsNullOrEmpty(FirstName) Then Return
        Dim s As String = GetKeyName
        Try
            ' Pointing the read key at the old path makes the getters below read from it.
            GetKeyName = "HKEY_CURRENT_USER\Software\Galtario\SaveToDB\2.0\Registration"
            Dim fn As String = FirstName
            If String.IsNullOrEmpty(fn) Then Return
            Dim ln As String = LastName
            Dim em As String = email
            Dim co As String = Company
            Dim cn As String = Country
            Dim st As String = State
            Dim p As String = ProductCode
            Dim a As String = ActivationCode
            Dim r As String = RegistrationCode
            Dim userRole As Integer = Role
            ' Reads switch back before the writes; the setters write to UserKeyName either way.
            GetKeyName = s
            ' Empty values are skipped so they do not delete values already in the current key.
            ' Role is written unconditionally, as 0 when the old key had none.
            If Not String.IsNullOrEmpty(fn) Then FirstName = fn
            If Not String.IsNullOrEmpty(ln) Then LastName = ln
            If Not String.IsNullOrEmpty(em) Then email = em
            If Not String.IsNullOrEmpty(co) Then Company = co
            If Not String.IsNullOrEmpty(cn) Then Country = cn
            If Not String.IsNullOrEmpty(st) Then State = st
            If Not String.IsNullOrEmpty(p) Then ProductCode = p
            If Not String.IsNullOrEmpty(a) Then ActivationCode = a
            If Not String.IsNullOrEmpty(r) Then RegistrationCode = r
            Role = userRole
        Finally
            ' Restoring the read key in Finally keeps later reads from going to the wrong key after
            ' an early return or an exception.
            GetKeyName = s
        End Try
    End Sub

    ''' <summary>
    ''' Copies every field from the current read key into the machine key by pointing the write key
    ''' at MachineKeyName while the setters run. Unlike CopyRegInfo2x, empty fields are passed on
    ''' too, which deletes them from the machine key. Write failures such as missing rights are
    ''' swallowed inside SetValue, so this returns normally even if nothing was stored.
    ''' </summary>
    Friend Shared Sub SetAllUsers()
        Dim s As String = UserKeyName
        Try
            Dim fn As String = FirstName
            Dim ln As String = LastName
            Dim em As String = email
            Dim co As String = Company
            Dim cn As String = Country
            Dim st As String = State
            Dim p As String = ProductCode
            Dim a As String = ActivationCode
            Dim r As String = RegistrationCode
            Dim userRole As Integer = Role
            UserKeyName = MachineKeyName
            FirstName = fn
            LastName = ln
            email = em
            Company = co
            Country = cn
            State = st
            ProductCode = p
            ActivationCode = a
            RegistrationCode = r
            Role = userRole
        Finally
            ' Restored in Finally so later writes go back to the user key even if a setter throws.
            UserKeyName = s
        End Try
    End Sub

    ''' <summary>
    ''' Same as the one-argument overload, but a Nothing or empty result is replaced with
    ''' defaultVersion.
    ''' </summary>
    Friend Shared Function GetAssemblyVersion(ByVal asmName As String, ByVal defaultVersion As String) As String
        Dim result As String = GetAssemblyVersion(asmName)
        If String.IsNullOrEmpty(result) Then Return defaultVersion
        Return result
    End Function

    Friend Shared Function GetAssemblyVersion(ByVal asmName As String) As String
        Try
            If Not File.Exists(asmName) Then
                Dim u As Uri = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
                asmName = Path.Combine(Path.GetDirectoryName(u.LocalPath), Path.GetFileName(asmName))
            End If
            Dim v As System.Version = AssemblyName.GetAssemblyName(asmName).Version
            Return String.Format(CultureInfo.InvariantCulture, _
                                 "{0}.{1}", v.Major, v.Minor)
        Catch ex As ArgumentException
        Catch ex As IO.IOException
        Catch ex As System.Security.SecurityException
        Catch ex As BadImageFormatException
        End Try
        Return Nothing
    End Function

#End Region

#Region "Common"

    ''' <summary>
    ''' Joins first name, last name and company with single spaces, using empty text for missing
    ''' parts. For example, first name A, no last name and company B give "A  B". RCode strips the
    ''' spaces before taking a checksum of it.
    ''' </summary>
    Friend Shared ReadOnly Property Licensee() As String
        Get
            Return CStr(GetValue("FirstName", "")) & " " & CStr(GetValue("LastName", "")) & _
                   " " & CStr(GetValue("Company", ""))
        End Get
    End Property

    ''' <summary>
    ''' Getters with a Nothing default return Nothing for a missing value, while those with an
    ''' empty-string default return empty text. The shown callers test both with
    ''' String.IsNullOrEmpty.
    ''' </summary>
    Friend Shared Property FirstName() As String
        Get
            Return CStr(GetValue("FirstName", Nothing))
        End Get
        Set(ByVal Value As String)
            SetValue("FirstName", Value)
        End Set
    End Property

    Friend Shared Property LastName() As String
        Get
            Return CStr(GetValue("LastName", Nothing))
        End Get
        Set(ByVal Value As String)
            SetValue("LastName", Value)
        End Set
    End Property

    Friend Shared Property Company() As String
        Get
            Return CStr(GetValue("Company", ""))
        End Get
        Set(ByVal Value As String)
            SetValue("Company", Value)
        End Set
    End Property

    Friend Shared Property email() As String
        Get
            Return CStr(GetValue("Email", Nothing))
        End Get
        Set(ByVal Value As String)
            SetValue("Email", Value)
        End Set
    End Property

    Friend Shared Property Country() As String
        Get
            Return CStr(GetValue("Country", ""))
        End Get
        Set(ByVal Value As String)
            SetValue("Country", Value)
        End Set
    End Property

    Friend Shared Property State() As String
        Get
            Return CStr(GetValue("State", ""))
        End Get
        Set(ByVal Value As String)
            SetValue("State", Value)
        End Set
    End Property

    ''' <summary>
    ''' Role and Subscribe pass integers to the Object overload of SetValue, so 0 is stored rather
    ''' than deleted. A missing Role reads as 0 and a missing Subscribe reads as 1.
    ''' </summary>
    Friend Shared Property Role() As Integer
        Get
            Return CInt(GetValue("Role", 0))
        End Get
        Set(ByVal Value As Integer)
            SetValue("Role", Value)
        End Set
    End Property

    Friend Shared Property Subscribe() As Integer
        Get
            Return CInt(GetValue("Subscribe", 1))
        End Get
        Set(ByVal Value As Integer)
            SetValue("Subscribe", Value)
        End Set
    End Property

    Friend Shared Property ProductCode() As String
        Get
            Return CStr(GetValue("ProductCode", ""))
        End Get
        Set(ByVal Value As String)
            SetValue("ProductCode", Value)
        End Set
    End Property

    Friend Shared Property RegistrationCode() As String
        Get
            Return CStr(GetValue("RegistrationCode", ""))
        End Get
        Set(ByVal Value As String)
            SetValue("RegistrationCode", Value)
        End Set
    End Property

    Friend Shared Property ActivationCode() As String
        Get
            Return CStr(GetValue("ActivationCode", ""))
        End Get
        Set(ByVal Value As String)
            SetValue("ActivationCode", Value)
        End Set
    End Property

    ''' <summary>
    ''' Registry.GetValue returns the default only when the value name is missing. When the key is
    ''' missing it returns Nothing, so this check maps that case to the default too.
    ''' </summary>
    Private Shared Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
        Dim result As Object = Registry.GetValue(GetKeyName, name, defaultValue)
        If result Is Nothing Then Return defaultValue
        Return result
    End Function

    ''' <summary>
    ''' Nothing deletes the named value from the write key if it exists; any other value is stored
    ''' there. The hive prefix is stripped so OpenSubKey gets a path relative to LocalMachine or
    ''' CurrentUser. Null-argument, security and access errors are swallowed, so a failed write is
    ''' silent.
    ''' </summary>
    Private Overloads Shared Sub SetValue(ByVal name As String, ByVal value As Object)
        Try
            If value Is Nothing Then
                If Not Registry.GetValue(UserKeyName, name, Nothing) Is Nothing Then
                    Dim key As RegistryKey
                    If UserKeyName.StartsWith("HKEY_LOCAL_MACHINE\", StringComparison.OrdinalIgnoreCase) Then
                        key = Registry.LocalMachine.OpenSubKey(UserKeyName.Replace("HKEY_LOCAL_MACHINE\", ""), True)
                    Else
                        key = Registry.CurrentUser.OpenSubKey(UserKeyName.Replace("HKEY_CURRENT_USER\", ""), True)
                    End If
                    key.DeleteValue(name)
                End If
                Return
            End If
            Registry.SetValue(UserKeyName, name, value)
        Catch ex As ArgumentNullException
        Catch ex As System.Security.SecurityException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Trims text before storing, and empty or whitespace-only text deletes the value instead. For
    ''' example, "  " removes the value and " x " stores "x".
    ''' </summary>
    Private Overloads Shared Sub SetValue(ByVal name As String, ByVal value As String)
        If String.IsNullOrEmpty(Trim(value)) Then
            SetValue(name, CType(Nothing, Object))
        Else
            SetValue(name, CType(Trim(value), Object))
        End If
    End Sub

#End Region

End Class
