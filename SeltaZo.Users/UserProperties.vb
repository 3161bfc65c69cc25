''' <summary>
''' One user as Users.Detail reads it and Users.Create and Edit write it. ADT fills the tagged
''' properties; UserAccount, PrimaryGroupPath and UserMustChangePasswordAtNextLogon are set by code.
''' </summary>
Public Class UserProperties
    <ADAttribute("Guid")> Public Property Guid As String
    <ADAttribute("Path")> Public Property Path As String
    <ADAttribute("cn")> Public Property Name As String
    <ADAttribute("sAMAccountName")> Public Property AccountName As String
    <ADAttribute("distinguishedName")> Public Property DistinguishedName As String
    ''' <summary>
    ''' DNs of the groups this user belongs to, without the primary group. AD.GetProperty hands back
    ''' a lone value rather than a list, yet a user in one group reads back here as a one-item list.
    ''' </summary>
    <ADAttribute("memberOf")> Public Property MemberOf As List(Of String)
    ''' <summary>
    ''' The RID of the primary group, 513 for a new user in the tests. It is resolved into
    ''' PrimaryGroupPath.
    ''' </summary>
    <ADAttribute("primaryGroupID")> Public Property PrimaryGroupID As Integer
    ''' <summary>
    ''' The raw flag word, which UserAccount holds decoded: 514 reads as NormalAccount with
    ''' AccountDisable, and 512 reads as NormalAccount alone.
    ''' </summary>
    <ADAttribute("userAccountControl")> Public Property UserAccountInt As Integer
    <ADAttribute("displayName")> Public Property DisplayName As String
    <ADAttribute("description")> Public Property Description As String
    <ADAttribute("profilePath")> Public Property ProfilePath As String
    <ADAttribute("scriptPath")> Public Property LogonScript As String
    <ADAttribute("homeDirectory")> Public Property HomeDirectory As String
    <ADAttribute("homeDrive")> Public Property HomeDrive As String
    <ADAttribute("givenName")> Public Property FirstName As String
    <ADAttribute("initials")> Public Property Initials As String
    <ADAttribute("sn")> Public Property LastName As String
    <ADAttribute("physicalDeliveryOfficeName")> Public Property Office As String
    <ADAttribute("telephoneNumber")> Public Property Telephone As String
    <ADAttribute("mail")> Public Property EMail As String
    <ADAttribute("wWWHomePage")> Public Property HomePage As String
    <ADAttribute("streetAddress")> Public Property Street As String
    <ADAttribute("postOfficeBox")> Public Property POBox As String
    <ADAttribute("l")> Public Property City As String
    <ADAttribute("st")> Public Property State As String
    <ADAttribute("postalCode")> Public Property PostalCode As String
    <ADAttribute("co")> Public Property Country As String
    <ADAttribute("c")> Public Property CountryCode As String
    <ADAttribute("homePhone")> Public Property HomePhone As String
    <ADAttribute("pager")> Public Property Pager As String
    <ADAttribute("mobile")> Public Property Mobile As String
    <ADAttribute("facsimileTelephoneNumber")> Public Property Fax As String
    <ADAttribute("ipPhone")> Public Property IPPhone As String
    <ADAttribute("info")> Public Property Info As String
    <ADAttribute("title")> Public Property Title As String
    <ADAttribute("department")> Public Property Department As String
    <ADAttribute("company")> Public Property Company As String
    <ADAttribute("manager")> Public Property Manager As String
    ''' <summary>
    ''' Octet string syntax, so it arrives as Byte(). Writing an empty array through
    ''' AD.InvokeSetBytes clears the attribute.
    ''' </summary>
    <ADAttribute("thumbnailPhoto")> Public Property Photo As Byte()
    ''' <summary>
    ''' Created with the object, so it is not Nothing even before any flags are decoded into it.
    ''' </summary>
    Public Property UserAccount As New UserAccountControl
    ''' <summary>
    ''' Found by AD.GetGroupPathByPrimaryGroupToken from PrimaryGroupID; 513 gives the Domain Users
    ''' group. It is Nothing when no group has that SID.
    ''' </summary>
    Public Property PrimaryGroupPath As String
    Public Property UserMustChangePasswordAtNextLogon As Boolean
End Class

''' <summary>
''' The userAccountControl bits as flags; Users.GetUserAccountControl and SetUserAccountControl
''' convert between the two.
''' </summary>
Public Class UserAccountControl
    Public Property Script As Boolean
    ''' <summary>
    ''' True for a flag word of 514 and false for 512.
    ''' </summary>
    Public Property AccountDisable As Boolean
    Public Property HomeDirRequired As Boolean
    Public Property Lockout As Boolean
    Public Property PasswordNotRequired As Boolean
    Public Property EncryptedTextPwdAllOwed As Boolean
    Public Property TempDuplicateAccount As Boolean
    Public Property NormalAccount As Boolean
    Public Property InterDomainTrustAccount As Boolean
    Public Property WorkstationTrustAccount As Boolean
    Public Property ServerTrustAccount As Boolean
    Public Property DontExpirePassword As Boolean
    Public Property MnsLogonAccount As Boolean
    Public Property SmartCardRequired As Boolean
    Public Property TrustedForDelegation As Boolean
    Public Property NotDelegated As Boolean
    Public Property UseDesKeyOnly As Boolean
    Public Property DontReqPreAuth As Boolean
    Public Property PasswordExpired As Boolean
    Public Property TrustedToAuthForDelegation As Boolean
    Public Property Reserved4 As Boolean
    Public Property Reserved1024 As Boolean
    Public Property Reserved16384 As Boolean
    Public Property Reserved32768 As Boolean
End Class
