Imports System.DirectoryServices
Imports Xunit

''' <summary>
''' Every class in this collection shares one DirectoryFixture, so they all work in the same test
''' unit, and xUnit does not run them in parallel.
''' </summary>
<Collection("Directory")>
Public Class ReadingTests
    Private ReadOnly Fixture As DirectoryFixture
    Private ReadOnly Users As New Users

    ''' <summary>
    ''' xUnit passes in the shared fixture; a new instance of this class, with its own Users, is
    ''' made for each test.
    ''' </summary>
    Public Sub New(ByVal Fixture As DirectoryFixture)
        Me.Fixture = Fixture
    End Sub

    <Fact>
    Public Sub ContainersListsDirectChildrenOfThreeCategoriesSortedByName()
        Dim Unit As String = DirectoryFixture.Add(Fixture.Path, "OU=Containers", "organizationalUnit")
        DirectoryFixture.Add(Unit, "CN=Zeta", "container")
        Dim Inner As String = DirectoryFixture.Add(Unit, "OU=Alpha", "organizationalUnit")
        DirectoryFixture.Add(Inner, "CN=Deeper", "container")

        ' Only direct children are listed. Deeper sits under Alpha and is left out, and Alpha
        ' sorts before Zeta by name.
        Dim Items As List(Of ContainersListItem) = New Containers().List(Unit)
        Assert.Equal({"Alpha", "Zeta"}, Items.Select(Function(Item) Item.Name))
        Assert.Equal({"organizationalUnit", "container"}, Items.Select(Function(Item) Item.Type))
        Assert.Equal(Inner, Items(0).Path)
        Assert.Equal(AD.GetDirectoryEntry(Inner).Guid.ToString, Items(0).Guid)

        ' With no argument the listing starts at the directory root. The fixture's unit is a
        ' direct child and appears, but Containers is nested in it and does not.
        Dim Top As List(Of ContainersListItem) = New Containers().List()
        Assert.Contains(Top, Function(Item) Item.Name = "Builtin" AndAlso Item.Type = "builtinDomain")
        Assert.Contains(Top, Function(Item) Item.Name = "Users" AndAlso Item.Type = "container")
        Assert.Contains(Top, Function(Item) Item.Path = Fixture.Path)
        Assert.DoesNotContain(Top, Function(Item) Item.Path = Unit)
    End Sub

    <Fact>
    Public Sub ListReturnsEveryUserSortedByCN()
        Dim Bob As UsersListItem = Fixture.NewUser("ListBob")
        Dim Ann As UsersListItem = Fixture.NewUser("ListAnn", 514)
        Dim All As List(Of UsersListItem) = Users.List()
        ' Filtering on the tag keeps out users made by other tests or earlier runs. Ann comes
        ' before Bob because the list is sorted by CN.
        Dim Ours As List(Of UsersListItem) = All.Where(Function(User) User.AccountName.StartsWith(Fixture.Tag & "List")).ToList
        Assert.Equal({Ann.Guid, Bob.Guid}, Ours.Select(Function(User) User.Guid))
        Assert.Contains(All, Function(User) User.AccountName = "Administrator")
        Assert.Equal(Fixture.Tag & "ListAnn", Ours(0).Name)
        Assert.Equal("ListAnn", Ours(0).DisplayName)
        Assert.Equal(514, Ours(0).UserAccountInt)
        Assert.Equal("LDAP://CN=" & Fixture.Tag & "ListAnn," & Fixture.Path.Substring(7), Ours(0).Path)
    End Sub

    <Fact>
    Public Sub ListByFilterSortsByTheGivenAttributeAndDecodesFlags()
        Dim First As UsersListItem = Fixture.NewUser("FilterA", 514)
        Dim Second As UsersListItem = Fixture.NewUser("FilterB")
        ' The display names run opposite to the account names. A result of B before A therefore
        ' shows that the sort uses displayName, not CN.
        AD.InvokeSet(First.Guid, "displayName", "2")
        AD.InvokeSet(Second.Guid, "displayName", "1")
        Dim Found As List(Of UsersListItem) = Users.List("(sAMAccountName=" & Fixture.Tag & "Filter*)", "displayName")
        Assert.Equal({Second.Guid, First.Guid}, Found.Select(Function(User) User.Guid))
        ' Found(1) is FilterA, created with 514, so both AccountDisable and NormalAccount are set.
        Assert.True(Found(1).UserAccount.AccountDisable)
        Assert.True(Found(1).UserAccount.NormalAccount)
        Assert.False(Found(0).UserAccount.AccountDisable)
    End Sub

    <Fact>
    Public Sub ListByManagerTakesADNOrPathOrNoneAndEscapesTheValue()
        Dim Boss As UsersListItem = Fixture.NewUser("Boss")
        Dim Report As UsersListItem = Fixture.NewUser("Report")
        ' The manager attribute holds a DN, so the path prefix is stripped before it is written.
        AD.InvokeSet(Report.Guid, "manager", Boss.Path.Substring("LDAP://".Length))
        Assert.Equal({Report.Guid}, Users.ListByManager(Boss.Path.Substring("LDAP://".Length)).Select(Function(User) User.Guid))
        Assert.Equal({Report.Guid}, Users.ListByManager(Boss.Path).Select(Function(User) User.Guid))
        ' An empty string lists users that have no manager: Boss is among them and Report is not.
        Dim Unmanaged As List(Of UsersListItem) = Users.ListByManager("")
        Assert.Contains(Unmanaged, Function(User) User.Guid = Boss.Guid)
        Assert.DoesNotContain(Unmanaged, Function(User) User.Guid = Report.Guid)
        ' "*" and "x)(cn=*" are matched as literal text, so neither widens the filter, and no
        ' manager has that value.
        Assert.Empty(Users.ListByManager("*"))
        Assert.Empty(Users.ListByManager("x)(cn=*"))
    End Sub

    <Fact>
    Public Sub ADTListTakesClassOrCategoryAndScope()
        Dim Inner As String = DirectoryFixture.Add(Fixture.Path, "OU=Scope", "organizationalUnit")
        Dim User As UsersListItem = Fixture.NewUser("Scope")
        Assert.Contains(ADT(Of UsersListItem).ListAll("user", Nothing, "CN"), Function(Item) Item.Guid = User.Guid)
        Dim Group As String = DirectoryFixture.Add(Fixture.Path, "CN=" & Fixture.Tag & "S1", "group").Substring("LDAP://".Length)
        AD.MemberOfAdd(User.Path.Substring("LDAP://".Length), Group)
        ' The full UserProperties is filled from the same search. MemberOf holds the one group and
        ' UserAccount is present.
        Dim Full As UserProperties = ADT(Of UserProperties).ListAll("user", Nothing, "CN").Single(Function(Item) Item.Guid = User.Guid)
        Assert.Equal({Group}, Full.MemberOf)
        Assert.NotNull(Full.UserAccount)
        ' With OneLevel only direct children of the root are found. The fixture's unit is one of
        ' them, while Scope inside it turns up only with Subtree.
        Dim OneLevel As List(Of ContainersListItem) = ADT(Of ContainersListItem).List(Nothing, "organizationalUnit", "CN", SearchScope.OneLevel)
        Assert.Contains(OneLevel, Function(Item) Item.Path = Fixture.Path)
        Assert.DoesNotContain(OneLevel, Function(Item) Item.Path = Inner)
        Assert.Contains(ADT(Of ContainersListItem).List(Nothing, "organizationalUnit", "CN", SearchScope.Subtree), Function(Item) Item.Path = Inner)
    End Sub

    <Fact>
    Public Sub CountKeepsToTheSizeLimitAndGivesZeroForABadFilter()
        Fixture.NewUser("CountA")
        Fixture.NewUser("CountB")
        Dim Filter As String = "(sAMAccountName=" & Fixture.Tag & "Count*)"
        Assert.Equal(2L, ADT(Of UsersListItem).Count(Filter))
        ' A malformed filter counts as 0 instead of raising an error.
        Assert.Equal(0L, ADT(Of UsersListItem).Count("(sAMAccountName="))
        Dim File As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Configuration).Assembly.Location), "SeltaZo.xml")
        Dim Settings As String = IO.File.ReadAllText(File)
        Try
            ' Configuration.Load reads the file on every call, so the next Count already sees a
            ' limit of 1. The Replace assumes the file sets the limit to 1000.
            IO.File.WriteAllText(File, Settings.Replace("<SearchSizeLimit>1000<", "<SearchSizeLimit>1<"))
            Assert.Equal(1L, ADT(Of UsersListItem).Count(Filter))
        Finally
            ' The original text is put back even when the assertion fails, because every later
            ' call reads the same file.
            IO.File.WriteAllText(File, Settings)
        End Try
    End Sub

    <Fact>
    Public Sub ListMailsReturnsUsersWithAMailNicknameSortedByCN()
        Dim Second As UsersListItem = Fixture.NewUser("MailB")
        Dim First As UsersListItem = Fixture.NewUser("MailA")
        ' MailC gets no mailNickname and must be missing from the result. A comes before B by CN,
        ' even though B's nickname was written first.
        Dim Without As UsersListItem = Fixture.NewUser("MailC")
        AD.InvokeSet(Second.Guid, "mailNickname", "b")
        AD.InvokeSet(First.Guid, "mailNickname", "a")
        Dim Ours = ADT(Of UsersListItem).ListMails().Where(Function(User) User.Name.StartsWith(Fixture.Tag))
        Assert.Equal({First.Guid, Second.Guid}, Ours.Select(Function(User) User.Guid))
    End Sub

    <Fact>
    Public Sub DetailReadsEveryPropertyGroupsAndPrimaryGroup()
        Dim User As UsersListItem = Fixture.NewUser("Detail")
        Dim DN As String = User.Path.Substring("LDAP://".Length)
        Dim GroupOne As String = DirectoryFixture.Add(Fixture.Path, "CN=" & Fixture.Tag & "G1", "group").Substring("LDAP://".Length)
        Dim GroupTwo As String = DirectoryFixture.Add(Fixture.Path, "CN=" & Fixture.Tag & "G2", "group").Substring("LDAP://".Length)
        AD.InvokeSet(User.Guid, "telephoneNumber", "555")
        ' 200 is above the signed byte range, so the round trip checks that the values survive the
        ' conversion between Byte and SByte.
        AD.InvokeSetBytes(User.Guid, "thumbnailPhoto", {1, 200})
        AD.MemberOfAdd(DN, GroupOne)

        Dim Detail As UserProperties = Users.Detail(User.Guid)
        Assert.Equal({GroupOne}, Detail.MemberOf)
        Assert.Equal(User.Guid, Detail.Guid)
        Assert.Equal(Fixture.Tag & "Detail", Detail.Name)
        Assert.Equal(Fixture.Tag & "Detail", Detail.AccountName)
        Assert.Equal(DN, Detail.DistinguishedName)
        Assert.Equal("Detail", Detail.DisplayName)
        Assert.Equal("555", Detail.Telephone)
        Assert.Equal(New Byte() {1, 200}, Detail.Photo)
        ' 513 is the primary group a new user gets. The expected path hard-codes the test domain's
        ' DN.
        Assert.Equal(513, Detail.PrimaryGroupID)
        Assert.Equal("LDAP://CN=Domain Users,CN=Users,DC=seltazo,DC=test", Detail.PrimaryGroupPath)
        Assert.True(Detail.UserAccount.NormalAccount)

        AD.MemberOfAdd(DN, GroupTwo)
        ' With a second group, memberOf holds several values. They are sorted because the test
        ' does not rely on the order the directory returns them in.
        Assert.Equal({GroupOne, GroupTwo}, Users.Detail(User.Guid).MemberOf.OrderBy(Function(Group) Group))
    End Sub
End Class
