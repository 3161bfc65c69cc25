Imports System.DirectoryServices
Imports Xunit

''' <summary>
''' The collection shares one DirectoryFixture, and xUnit runs these tests one after another.
''' Fixture.Tag prefixes every name so that these objects can be told apart.
''' </summary>
<Collection("Directory")>
Public Class WritingTests
    Private ReadOnly Fixture As DirectoryFixture
    Private ReadOnly Users As New Users

    Public Sub New(ByVal Fixture As DirectoryFixture)
        Me.Fixture = Fixture
    End Sub

    ''' <summary>
    ''' The tests compare this value with 0L after a password change is forced.
    ''' </summary>
    Private Function PasswordLastSet(ByVal Guid As String) As Object
        Return AD.GetProperty(AD.GetDirectoryEntry(AD.ConvertGuidToPath(Guid)), "pwdLastSet")
    End Function

    <Fact>
    Public Sub CreateMakesTheAccountOrTellsWhyNot()
        Dim User As New UserProperties With {.Name = Fixture.Tag & "Create CN", .AccountName = Fixture.Tag & "Create", .DisplayName = "Created"}
        User.UserAccount = Users.GetUserAccountControl(512)
        User.UserMustChangePasswordAtNextLogon = True
        Assert.Equal(Users.CreateUserErrors.None, Users.Create(Fixture.Path, User, "Secret#1234"))
        Dim Created As UserProperties = Users.Detail(Users.List("(sAMAccountName=" & Fixture.Tag & "Create)", "CN").Single.Guid)
        Assert.Equal(Fixture.Tag & "Create CN", Created.Name)
        Assert.Equal("Created", Created.DisplayName)
        Assert.Equal(512, Created.UserAccountInt)
        ' A pwdLastSet of 0 is how the test checks that UserMustChangePasswordAtNextLogon was
        ' applied.
        Assert.Equal(0L, PasswordLastSet(Created.Guid))

        User.Name = Fixture.Tag & "Another CN"
        ' Only the CN differs, so the account name that is already in use makes Create report
        ' UserExists.
        Assert.Equal(Users.CreateUserErrors.UserExists, Users.Create(Fixture.Path, User, "Secret#1234"))
        ' A group, not a user, holds this account name, so the clash is expected across object
        ' classes.
        Dim Group As String = DirectoryFixture.Add(Fixture.Path, "CN=" & Fixture.Tag & "Taken", "group")
        AD.InvokeSet(AD.GetDirectoryEntry(Group).Guid.ToString, "sAMAccountName", Fixture.Tag & "Taken")
        User.AccountName = Fixture.Tag & "Taken"
        Assert.Equal(Users.CreateUserErrors.UserExists, Users.Create(Fixture.Path, User, "Secret#1234"))
        User.AccountName = Fixture.Tag & "Short"
        Assert.Equal(Users.CreateUserErrors.PasswordBad, Users.Create(Fixture.Path, User, "a"))
        ' The rejected attempts must leave no object behind under the new CN.
        Assert.Equal(0L, ADT(Of UsersListItem).Count("(cn=" & Fixture.Tag & "Another CN)"))
        Assert.Equal(Users.CreateUserErrors.Other, Users.Create("LDAP://OU=Missing," & Fixture.Path.Substring(7), User, "Secret#1234"))
    End Sub

    <Fact>
    Public Sub EditWritesEveryAttributeFlagsPhotoAndMemberships()
        Dim Listed As UsersListItem = Fixture.NewUser("Edit")
        Dim Boss As UsersListItem = Fixture.NewUser("EditBoss")
        Dim Groups = {"E1", "E2", "E3"}.Select(Function(Name) DirectoryFixture.Add(Fixture.Path, "CN=" & Fixture.Tag & Name, "group").Substring(7)).ToList
        Dim User As UserProperties = Users.Detail(Listed.Guid)
        AD.MemberOfAdd(User.DistinguishedName, Groups(0))
        AD.MemberOfAdd(User.DistinguishedName, Groups(1))
        AD.InvokeSet(Listed.Guid, "description", "old")

        ' Reflection picks each string property that carries ADAttribute. The excluded ones
        ' identify or name the object, or are checked below with their own values.
        Dim Written = GetType(UserProperties).GetProperties.Where(Function(Item) Item.PropertyType Is GetType(String) AndAlso
            Item.GetCustomAttributes(GetType(ADAttribute), False).Any AndAlso
            Not {"Guid", "Path", "Name", "AccountName", "DistinguishedName", "Manager", "CountryCode", "Description"}.Contains(Item.Name)).ToList
        For Each Item In Written
            ' Left(Name, 6) gives each property its own value, e.g. "DisplayName" becomes
            ' "Displa".
            Item.SetValue(User, Left(Item.Name, 6), Nothing)
        Next
        User.CountryCode = "NZ"
        User.Manager = Boss.Path.Substring(7)
        ' The description was "old", so an empty string must clear the attribute, and Detail then
        ' reads it back as Nothing.
        User.Description = ""
        User.UserAccount = Users.GetUserAccountControl(514)
        User.UserMustChangePasswordAtNextLogon = True
        User.Photo = {9, 0, 255}
        ' The user starts in E1 and E2, so Edit must add E3 and remove E1.
        User.MemberOf = New List(Of String) From {Groups(1), Groups(2)}
        Users.Edit(Listed.Guid, User)

        Dim Read As UserProperties = Users.Detail(Listed.Guid)
        For Each Item In Written
            Assert.Equal(Left(Item.Name, 6), Item.GetValue(Read, Nothing))
        Next
        Assert.Equal("NZ", Read.CountryCode)
        Assert.Equal(User.Manager, Read.Manager)
        Assert.Null(Read.Description)
        Assert.True(Read.UserAccount.AccountDisable)
        Assert.Equal(0L, PasswordLastSet(Listed.Guid))
        Assert.Equal(New Byte() {9, 0, 255}, Read.Photo)
        Assert.Equal({Groups(1), Groups(2)}, Read.MemberOf.OrderBy(Function(Group) Group))

        ' Nothing leaves the memberships as they are, while an empty list removes them all.
        User.MemberOf = Nothing
        Users.Edit(Listed.Guid, User)
        Assert.Equal(2, Users.Detail(Listed.Guid).MemberOf.Count)
        User.MemberOf = New List(Of String)
        Users.Edit(Listed.Guid, User)
        Assert.Null(Users.Detail(Listed.Guid).MemberOf)
    End Sub

    <Fact>
    Public Sub ResetPasswordSetsItAndForcesAChange()
        Dim Listed As UsersListItem = Fixture.NewUser("Reset")
        Users.ResetPassword(Listed.Guid, "Changed#5678")
        Assert.Equal(0L, PasswordLastSet(Listed.Guid))
        ' The reset is expected to leave lockoutTime at 0 as well.
        Assert.Equal(0L, AD.GetProperty(AD.GetDirectoryEntry(AD.ConvertGuidToPath(Listed.Guid)), "lockoutTime"))
        ' Reading Guid forces a bind as the user, which must throw. The exception text is returned
        ' for the checks below.
        Dim Bind = Function(Password As String) Assert.ThrowsAny(Of Exception)(Function() New DirectoryEntry(Listed.Path, Listed.Path.Substring(7), Password).Guid).ToString
        ' The new and old passwords must fail with different directory codes, so the new one is
        ' told apart from the old one.
        Assert.Contains("data 773", Bind("Changed#5678"))
        Assert.Contains("data 52e", Bind("Secret#1234"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheUser()
        Dim Listed As UsersListItem = Fixture.NewUser("Delete")
        Users.Delete(Listed.Guid)
        Assert.Empty(Users.List("(sAMAccountName=" & Fixture.Tag & "Delete)", "CN"))
        ' Detail is expected to throw for the GUID of a deleted user.
        Assert.ThrowsAny(Of Exception)(Function() Users.Detail(Listed.Guid))
    End Sub
End Class
