' Manages Active Directory user accounts by passing attribute names and values to the AD and ADT
' helpers: listing, reading, creating, editing, deleting and resetting passwords. Users holds no
' state, and each method works on the user named by a Guid string. Edit calls Detail first so it
' can compare the memberships as they stand with the requested ones. GetUserAccountControl turns
' the userAccountControl integer into a UserAccountControl of flags and SetUserAccountControl
' turns it back, so reads and writes share one bit layout. UsersListItem is the row type for
' listings, and each of its directory-backed properties is tagged with ADAttribute.
Imports SeltaZo.AD

Public Class Users
    ''' <summary>
    ''' Result of Create. PasswordBad is returned only after the new object has been passed to
    ''' Delete again, and Other covers any exception that reaches the outer handler.
    ''' </summary>
    Public Enum CreateUserErrors
        None
        UserExists
        PasswordBad
        Other
    End Enum

    ''' <summary>
    ''' One row of the membership comparison in Edit. IsNew marks a group that only the requested
    ''' list has, and IsDeleted marks a group that only the current list has. A row with both false
    ''' is left alone.
    ''' </summary>
    Private Structure Members
        Dim Path As String
        Dim IsNew As Boolean
        Dim IsDeleted As Boolean
    End Structure

    ''' <summary>
    ''' Unlike List(Value, Sort), this overload never decodes UserAccountInt, so each item's
    ''' UserAccount stays the empty instance that UsersListItem creates.
    ''' </summary>
    Public Function List() As List(Of UsersListItem)

        Return ADT(Of UsersListItem).ListAll("user", "person", "CN")
    End Function
    ''' <summary>
    ''' Nothing counts as equal to "" in Visual Basic, so a Nothing manager also selects the users
    ''' whose manager attribute is unset.
    ''' </summary>
    Public Function ListByManager(ByVal Manager As String) As List(Of UsersListItem)
        Dim Filter As String
        If Manager = "" Then
            Filter = "(&(objectCategory=user)(objectClass=user)(!(manager=*)))"
        Else
            Filter = "(&(objectCategory=user)(objectClass=user)(manager=" & EscapeLdapFilter(Manager.Replace("LDAP://", "")) & "))"
        End If
        Return ADT(Of UsersListItem).List(Filter, "CN")
    End Function

    Public Function List(ByVal Value As String, ByVal Sort As String) As List(Of UsersListItem)
        ' Value and Sort go to ADT unchanged. Each returned item then gets its UserAccount flags
        ' decoded from the raw integer.
        Dim Items As List(Of UsersListItem) = ADT(Of UsersListItem).List(Value, Sort)
        For Each Item As UsersListItem In Items
            Item.UserAccount = GetUserAccountControl(Item.UserAccountInt)
        Next
        Return Items
    End Function

    Public Function Detail(ByVal Guid As String) As UserProperties
        Dim User As UserProperties = ADT(Of UserProperties).GetProperties(Guid)
        ' The primary group is kept as a number, not as a memberOf entry, so its path is looked up
        ' from that number.
        User.PrimaryGroupPath = AD.GetGroupPathByPrimaryGroupToken(User.PrimaryGroupID)
        User.UserAccount = GetUserAccountControl(User.UserAccountInt)
        Return User
    End Function
    Public Sub Delete(ByVal Guid As String)
        AD.Delete(Guid)
    End Sub
    Public Sub Edit(ByVal Guid As String, ByVal user As UserProperties)
        ' Read before any write so that Current.MemberOf holds the memberships as they were, for the
        ' comparison below.
        Dim Current As UserProperties = Detail(Guid)

        AD.InvokeSet(Guid, "displayName", user.DisplayName)
        AD.InvokeSet(Guid, "description", user.Description)
        AD.InvokeSet(Guid, "profilePath", user.ProfilePath)
        AD.InvokeSet(Guid, "scriptPath", user.LogonScript)
        AD.InvokeSet(Guid, "homeDirectory", user.HomeDirectory)
        AD.InvokeSet(Guid, "homeDrive", user.HomeDrive)

        AD.InvokeSet(Guid, "userAccountControl", SetUserAccountControl(user.UserAccount))

        AD.InvokeSet(Guid, "givenName", user.FirstName)
        AD.InvokeSet(Guid, "initials", user.Initials)
        AD.InvokeSet(Guid, "sn", user.LastName)

        AD.InvokeSet(Guid, "physicalDeliveryOfficeName", user.Office)
        AD.InvokeSet(Guid, "telephoneNumber", user.Telephone)
        AD.InvokeSet(Guid, "mail", user.EMail)
        AD.InvokeSet(Guid, "wWWHomePage", user.HomePage)
        ' When the flag is false, pwdLastSet is not touched, so clearing the checkbox does not
        ' undo an earlier forced change.
        If user.UserMustChangePasswordAtNextLogon Then
            AD.InvokeSet(Guid, "pwdLastSet", 0)
        End If
        AD.InvokeSet(Guid, "streetAddress", user.Street)
        AD.InvokeSet(Guid, "postOfficeBox", user.POBox)
        AD.InvokeSet(Guid, "l", user.City)
        AD.InvokeSet(Guid, "st", user.State)
        AD.InvokeSet(Guid, "postalCode", user.PostalCode)
        AD.InvokeSet(Guid, "co", user.Country)
        AD.InvokeSet(Guid, "c", user.CountryCode)
        AD.InvokeSet(Guid, "homePhone", user.HomePhone)
        AD.InvokeSet(Guid, "pager", user.Pager)
        AD.InvokeSet(Guid, "mobile", user.Mobile)
        AD.InvokeSet(Guid, "facsimileTelephoneNumber", user.Fax)
        AD.InvokeSet(Guid, "ipPhone", user.IPPhone)
        AD.InvokeSet(Guid, "info", user.Info)
        AD.InvokeSet(Guid, "title", user.Title)
        AD.InvokeSet(Guid, "department", user.Department)
        AD.InvokeSet(Guid, "company", user.Company)
        AD.InvokeSet(Guid, "manager", user.Manager)
        AD.InvokeSetBytes(Guid, "thumbnailPhoto", user.Photo)

        ' Nothing in user.MemberOf leaves all memberships alone. An empty list instead marks every
        ' current group for removal.
        If Not IsNothing(user.MemberOf) Then
            Dim m As Members
            Dim l As New List(Of Members)
            If Not IsNothing(Current.MemberOf) Then
                ' Every current group starts out marked for removal. The next loop clears the mark
                ' on each group that the request keeps.
                For i As Integer = 0 To Current.MemberOf.Count - 1
                    m = New Members
                    m.IsNew = False
                    m.IsDeleted = True
                    m.Path = Current.MemberOf(i)
                    l.Add(m)
                Next
            End If

            ' For example, current {A, B} and requested {B, C} give rows A (deleted), B (kept) and
            ' C (new), so C is added and A removed. Rows added here also take part in the search,
            ' so a group listed twice in the request is added only once.
            For i As Integer = 0 To user.MemberOf.Count - 1
                Dim b As Boolean = False
                For j As Integer = 0 To l.Count - 1
                    ' This is plain string equality on the full path, so two spellings of the same
                    ' group are treated as different groups.
                    If l(j).Path = user.MemberOf(i) Then
                        ' Members is a structure, so l(j) returns a copy. The copy has to be
                        ' changed and then written back, or the change to IsDeleted would be lost.
                        Dim mx As Members
                        mx = l(j)
                        mx.IsDeleted = False
                        l(j) = mx
                        b = True
                        Exit For
                    End If
                Next
                If Not b Then
                    Dim mn As New Members
                    mn.IsNew = True
                    mn.IsDeleted = False
                    mn.Path = user.MemberOf(i)
                    l.Add(mn)
                End If
            Next
            Dim mm As Members
            For i As Integer = 0 To l.Count - 1
                mm = l(i)
                If mm.IsNew Then
                    ' The changes use the DistinguishedName from the submitted user, not from
                    ' Current, so the caller must fill it in.
                    AD.MemberOfAdd(user.DistinguishedName, mm.Path)
                End If
                If mm.IsDeleted Then
                    AD.MemberOfDelete(user.DistinguishedName, mm.Path)
                End If
            Next
        End If
    End Sub

    Public Function Create(ByVal Path As String, ByVal User As UserProperties, ByVal UserPassword As String) As CreateUserErrors
        Try
            ' An account name is unique among all objects, groups included, so any class counts.
            If Not AD.IsExists(User.AccountName, "*", "samAccountName") Then
                ' The object gets its account name only after it has been created. If SetPassword
                ' then fails, the object is passed to Delete so a rejected password does not leave
                ' an account behind.
                Dim Guid As String = AD.CreateObject(Path, User.Name, "user")
                AD.InvokeSet(Guid, "samAccountName", User.AccountName)
                Try
                    AD.Invoke(Guid, "SetPassword", UserPassword)
                Catch
                    Me.Delete(Guid)
                    Return Users.CreateUserErrors.PasswordBad
                End Try
                AD.InvokeSet(Guid, "displayName", User.DisplayName)
                AD.InvokeSet(Guid, "userAccountControl", Me.SetUserAccountControl(User.UserAccount))
                If User.UserMustChangePasswordAtNextLogon Then
                    AD.InvokeSet(Guid, "pwdLastSet", 0)
                End If
            Else
                Return Users.CreateUserErrors.UserExists
            End If
        Catch
            Return Users.CreateUserErrors.Other
        End Try
        Return CreateUserErrors.None
    End Function

    ''' <summary>
    ''' Each bit is tested on its own. For example, 514 = 512 + 2 sets NormalAccount and
    ''' AccountDisable. A bit that has no field here, such as 64, is not kept in the result.
    ''' </summary>
    Public Function GetUserAccountControl(ByVal Value As Int32) As UserAccountControl
        Dim c As New UserAccountControl
        If (Value And 1) = 1 Then
            c.Script = True
        End If
        If (Value And 2) = 2 Then
            c.AccountDisable = True
        End If
        If (Value And 8) = 8 Then
            c.HomeDirRequired = True
        End If
        If (Value And 16) = 16 Then
            c.Lockout = True
        End If
        If (Value And 32) = 32 Then
            c.PasswordNotRequired = True
        End If
        If (Value And 128) = 128 Then
            c.EncryptedTextPwdAllOwed = True
        End If
        If (Value And 256) = 256 Then
            c.TempDuplicateAccount = True
        End If
        If (Value And 512) = 512 Then
            c.NormalAccount = True
        End If
        If (Value And 2048) = 2048 Then
            c.InterDomainTrustAccount = True
        End If
        If (Value And 4096) = 4096 Then
            c.WorkstationTrustAccount = True
        End If
        If (Value And 8192) = 8192 Then
            c.ServerTrustAccount = True
        End If
        If (Value And 65536) = 65536 Then
            c.DontExpirePassword = True
        End If
        If (Value And 131072) = 131072 Then
            c.MnsLogonAccount = True
        End If
        If (Value And 262144) = 262144 Then
            c.SmartCardRequired = True
        End If
        If (Value And 524288) = 524288 Then
            c.TrustedForDelegation = True
        End If
        If (Value And 1048576) = 1048576 Then
            c.NotDelegated = True
        End If
        If (Value And 2097152) = 2097152 Then
            c.UseDesKeyOnly = True
        End If
        If (Value And 4194304) = 4194304 Then
            c.DontReqPreAuth = True
        End If
        If (Value And 8388608) = 8388608 Then
            c.PasswordExpired = True
        End If
        If (Value And 16777216) = 16777216 Then
            c.TrustedToAuthForDelegation = True
        End If
        If (Value And 4) = 4 Then
            c.Reserved4 = True
        End If
        If (Value And 1024) = 1024 Then
            c.Reserved1024 = True
        End If
        If (Value And 16384) = 16384 Then
            c.Reserved16384 = True
        End If
        If (Value And 32768) = 32768 Then
            c.Reserved32768 = True
        End If
        Return c
    End Function

    ''' <summary>
    ''' The inverse of GetUserAccountControl. NormalAccount and AccountDisable give 512 + 2 = 514
    ''' again. The Reserved fields put bits 4, 1024, 16384 and 32768 back, so those survive a
    ''' read-then-write round trip.
    ''' </summary>
    Public Function SetUserAccountControl(ByVal User As UserAccountControl) As Int32
        Dim Value As Int32 = 0
        If User.Script Then
            Value = Value + 1
        End If
        If User.AccountDisable Then
            Value = Value + 2
        End If
        If User.HomeDirRequired Then
            Value = Value + 8
        End If
        If User.Lockout Then
            Value = Value + 16
        End If
        If User.PasswordNotRequired Then
            Value = Value + 32
        End If
        If User.EncryptedTextPwdAllOwed Then
            Value = Value + 128
        End If
        If User.TempDuplicateAccount Then
            Value = Value + 256
        End If
        If User.NormalAccount Then
            Value = Value + 512
        End If
        If User.InterDomainTrustAccount Then
            Value = Value + 2048
        End If
        If User.WorkstationTrustAccount Then
            Value = Value + 4096
        End If
        If User.ServerTrustAccount Then
            Value = Value + 8192
        End If
        If User.DontExpirePassword Then
            Value = Value + 65536
        End If
        If User.MnsLogonAccount Then
            Value = Value + 131072
        End If
        If User.SmartCardRequired Then
            Value = Value + 262144
        End If
        If User.TrustedForDelegation Then
            Value = Value + 524288
        End If
        If User.NotDelegated Then
            Value = Value + 1048576
        End If
        If User.UseDesKeyOnly Then
            Value = Value + 2097152
        End If
        If User.DontReqPreAuth Then
            Value = Value + 4194304
        End If
        If User.PasswordExpired Then
            Value = Value + 8388608
        End If
        If User.TrustedToAuthForDelegation Then
            Value = Value + 16777216
        End If
        If User.Reserved4 Then
            Value = Value + 4
        End If
        If User.Reserved1024 Then
            Value = Value + 1024
        End If
        If User.Reserved16384 Then
            Value = Value + 16384
        End If
        If User.Reserved32768 Then
            Value = Value + 32768
        End If
        Return Value
    End Function

    Public Sub ResetPassword(ByVal Guid As String, ByVal UserPassword As String)
        ' The password is set first. Setting pwdLastSet to 0 then makes the user choose a new
        ' password at the next logon, and setting LockOutTime to 0 clears a lockout.
        AD.Invoke(Guid, "SetPassword", UserPassword)
        AD.InvokeSet(Guid, "pwdLastSet", 0)
        AD.InvokeSet(Guid, "LockOutTime", 0)
    End Sub
End Class

Public Class UsersListItem
    Private _Name As String
    Private _Path As String
    Private _Guid As String
    Private _DisplayName As String
    Private _AccountName As String
    Private _UserAccountControlInt As Integer
    ''' <summary>
    ''' Created up front so UserAccount is never Nothing, even for items from the parameterless
    ''' List, which does not decode the flags.
    ''' </summary>
    Private _UserAccountControl As New UserAccountControl
    Private _Manager As String
    <ADAttribute("CN")> Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property
    <ADAttribute("sAMAccountName")> Public Property AccountName() As String
        Get
            Return _AccountName
        End Get
        Set(ByVal value As String)
            _AccountName = value
        End Set
    End Property

    <ADAttribute("Path")> Public Property Path() As String
        Get
            Return _Path
        End Get
        Set(ByVal value As String)
            _Path = value
        End Set
    End Property

    <ADAttribute("Guid")> Public Property Guid() As String
        Get
            Return _Guid
        End Get
        Set(ByVal value As String)
            _Guid = value
        End Set
    End Property

    <ADAttribute("displayName")> Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal value As String)
            _DisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' The raw userAccountControl integer. Users.List(Value, Sort) decodes it into UserAccount,
    ''' which has no ADAttribute of its own.
    ''' </summary>
    <ADAttribute("userAccountControl")> Public Property UserAccountInt() As Integer
        Get
            Return _UserAccountControlInt
        End Get
        Set(ByVal value As Integer)
            _UserAccountControlInt = value
        End Set
    End Property

    Public Property UserAccount() As UserAccountControl
        Get
            Return _UserAccountControl
        End Get
        Set(ByVal value As UserAccountControl)
            _UserAccountControl = value
        End Set
    End Property

    <ADAttribute("manager")> Public Property Manager() As String
        Get
            Return _Manager
        End Get
        Set(ByVal value As String)
            _Manager = value
        End Set
    End Property
End Class
