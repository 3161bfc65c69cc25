Imports System.DirectoryServices
Imports Xunit

''' <summary>
''' An organisational unit of the test run under the directory root, removed at the end. Account
''' names start with Tag, so that a run does not meet the users of an earlier one.
''' </summary>
Public Class DirectoryFixture
    Implements IDisposable
    Public ReadOnly Tag As String = "t" & (Environment.TickCount Mod 100000) & "_"
    Public ReadOnly Path As String

    Public Sub New()
        Path = Add(New Configuration().Load().Root, "OU=" & Tag, "organizationalUnit")
    End Sub

    ''' <summary>
    ''' Creates a child object under the parent path and returns the child's path.
    ''' </summary>
    Public Shared Function Add(ByVal Parent As String, ByVal Name As String, ByVal objectClass As String) As String
        Dim Entry As DirectoryEntry = AD.GetDirectoryEntry(Parent).Children.Add(Name, objectClass)
        Entry.CommitChanges()
        Return Entry.Path
    End Function

    ''' <summary>
    ''' Creates an enabled user in the test unit through Users.Create and returns it as listed.
    ''' </summary>
    Public Function NewUser(ByVal Name As String, Optional ByVal Flags As Integer = 512) As UsersListItem
        Dim User As New UserProperties With {.Name = Tag & Name, .AccountName = Tag & Name, .DisplayName = Name}
        User.UserAccount = New Users().GetUserAccountControl(Flags)
        Assert.Equal(Users.CreateUserErrors.None, New Users().Create(Path, User, "Secret#1234"))
        Return New Users().List("(sAMAccountName=" & Tag & Name & ")", "CN").Single
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        AD.GetDirectoryEntry(Path).DeleteTree()
    End Sub
End Class

<CollectionDefinition("Directory")>
Public Class DirectoryCollection
    Implements ICollectionFixture(Of DirectoryFixture)
End Class
