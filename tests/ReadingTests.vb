Imports System.DirectoryServices
Imports Xunit

<Collection("Directory")>
Public Class ReadingTests
    Private ReadOnly Fixture As DirectoryFixture
    Private ReadOnly Users As New Users

    Public Sub New(ByVal Fixture As DirectoryFixture)
        Me.Fixture = Fixture
    End Sub

    <Fact>
    Public Sub ContainersListsDirectChildrenOfThreeCategoriesSortedByName()
        Dim Unit As String = DirectoryFixture.Add(Fixture.Path, "OU=Containers", "organizationalUnit")
        DirectoryFixture.Add(Unit, "CN=Zeta", "container")
        Dim Inner As String = DirectoryFixture.Add(Unit, "OU=Alpha", "organizationalUnit")
        DirectoryFixture.Add(Inner, "CN=Deeper", "container")

        Dim Items As List(Of ContainersListItem) = New Containers().List(Unit)
        Assert.Equal({"Alpha", "Zeta"}, Items.Select(Function(Item) Item.Name))
        Assert.Equal({"organizationalUnit", "container"}, Items.Select(Function(Item) Item.Type))
        Assert.Equal(Inner, Items(0).Path)
        Assert.Equal(AD.GetDirectoryEntry(Inner).Guid.ToString, Items(0).Guid)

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
        Dim Ours As List(Of UsersListItem) = All.Where(Function(User) User.AccountName.StartsWith(Fixture.Tag & "List")).ToList
        Assert.Equal({Ann.Guid, Bob.Guid}, Ours.Select(Function(User) User.Guid))
        Assert.Contains(All, Function(User) User.AccountName = "Administrator")
        Assert.Equal(Fixture.Tag & "ListAnn", Ours(0).Name)
        Assert.Equal("ListAnn", Ours(0).DisplayName)
        Assert.Equal(514, Ours(0).UserAccountInt)
        Assert.Equal("LDAP://CN=" & Fixture.Tag & "ListAnn," & Fixture.Path.Substring(7), Ours(0).Path)
    End Sub
End Class
