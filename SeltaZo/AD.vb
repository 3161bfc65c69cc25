Imports System.DirectoryServices

''' <summary>
''' Every directory call of the library goes through here, with the root path and the
''' credentials from the settings. An object is named by its GUID, as CreateObject returns it.
''' </summary>
Public Module AD
    Public Function GetDirectoryEntry() As DirectoryEntry
        Dim Settings As SettingItems = New Configuration().Load()
        Return New DirectoryEntry(Settings.Root, Settings.UserName, Settings.Password)
    End Function

    Public Function GetDirectoryEntry(ByVal Path As String) As DirectoryEntry
        Dim Settings As SettingItems = New Configuration().Load()
        Return New DirectoryEntry(Path, Settings.UserName, Settings.Password)
    End Function

    ''' <summary>
    ''' Nothing when the object has no such value, the value itself when it has one, and a
    ''' List(Of String) when it has several.
    ''' </summary>
    Public Function GetProperty(ByVal Result As SearchResult, ByVal Name As String) As Object
        Return GetValue(Result.Properties(Name))
    End Function

    Public Function GetProperty(ByVal Entry As DirectoryEntry, ByVal Name As String) As Object
        Return GetValue(Entry.Properties(Name))
    End Function

    Private Function GetValue(ByVal Values As ICollection) As Object
        If Values.Count = 0 Then Return Nothing
        If Values.Count = 1 Then Return Values.Cast(Of Object).First
        Return Values.Cast(Of Object).Select(Function(Value) CStr(Value)).ToList
    End Function

    Public Function ConvertGuidToPath(ByVal Guid As String) As String
        Return "LDAP://<GUID=" & Guid & ">"
    End Function

    Public Sub Delete(ByVal Id As String)
        GetDirectoryEntry(ConvertGuidToPath(Id)).DeleteTree()
    End Sub

    ''' <summary>
    ''' Writes and commits one value. A blank or Nothing value clears the attribute, since the
    ''' directory refuses an empty string.
    ''' </summary>
    Public Sub InvokeSet(ByVal Id As String, ByVal Name As String, ByVal Value As Object)
        Dim Entry As DirectoryEntry = GetDirectoryEntry(ConvertGuidToPath(Id))
        If IsNothing(Value) OrElse Value.ToString = "" Then
            Entry.Properties(Name).Clear()
        Else
            Entry.InvokeSet(Name, Value)
        End If
        Entry.CommitChanges()
    End Sub

    Public Sub InvokeSetBytes(ByVal Id As String, ByVal Name As String, ByVal Value As Byte())
        If Not IsNothing(Value) AndAlso Value.Length = 0 Then Value = Nothing
        InvokeSet(Id, Name, Value)
    End Sub

    ''' <summary>
    ''' Calls a method of the object, such as SetPassword; its failure reaches the caller.
    ''' </summary>
    Public Sub Invoke(ByVal Id As String, ByVal Method As String, ByVal ParamArray Args() As Object)
        GetDirectoryEntry(ConvertGuidToPath(Id)).Invoke(Method, Args)
    End Sub

    ''' <summary>
    ''' Whether an object of the class has that value in the attribute.
    ''' </summary>
    Public Function IsExists(ByVal Value As String, ByVal objectClass As String, ByVal Attribute As String) As Boolean
        Dim Searcher As New DirectorySearcher(GetDirectoryEntry)
        Searcher.Filter = "(&(objectClass=" & objectClass & ")(" & Attribute & "=" & EscapeLdapFilter(Value) & "))"
        Return Not IsNothing(Searcher.FindOne)
    End Function

    ''' <summary>
    ''' Creates CN=Name under the parent, commits it and returns its GUID.
    ''' </summary>
    Public Function CreateObject(ByVal ParentPath As String, ByVal Name As String, ByVal objectClass As String) As String
        Dim Entry As DirectoryEntry = GetDirectoryEntry(ParentPath).Children.Add("CN=" & Name, objectClass)
        Entry.CommitChanges()
        Return Entry.Guid.ToString
    End Function

    Public Sub MemberOfAdd(ByVal UserDN As String, ByVal GroupDN As String)
        Dim Group As DirectoryEntry = GetDirectoryEntry("LDAP://" & GroupDN)
        Group.Properties("member").Add(UserDN)
        Group.CommitChanges()
    End Sub

    Public Sub MemberOfDelete(ByVal UserDN As String, ByVal GroupDN As String)
        Dim Group As DirectoryEntry = GetDirectoryEntry("LDAP://" & GroupDN)
        Group.Properties("member").Remove(UserDN)
        Group.CommitChanges()
    End Sub

    ''' <summary>
    ''' The path of the group whose primaryGroupToken is that number. The token is constructed and
    ''' cannot stand in a filter, so the group is found by its SID: the domain's SID and that RID.
    ''' </summary>
    Public Function GetGroupPathByPrimaryGroupToken(ByVal PrimaryGroupID As Integer) As String
        Dim Entry As DirectoryEntry = GetDirectoryEntry()
        Dim DomainSid As New Security.Principal.SecurityIdentifier(CType(GetProperty(Entry, "objectSid"), Byte()), 0)
        Dim Searcher As New DirectorySearcher(Entry)
        Searcher.Filter = "(objectSid=" & DomainSid.Value & "-" & PrimaryGroupID & ")"
        Dim Result As SearchResult = Searcher.FindOne
        If IsNothing(Result) Then Return Nothing
        Return Result.Path
    End Function

    ''' <summary>
    ''' Escapes the filter metacharacters so a value cannot change the structure of the filter.
    ''' </summary>
    Public Function EscapeLdapFilter(ByVal Value As String) As String
        ' The backslash is replaced first so that the escapes added afterwards are not escaped
        ' again. For example, "a(b)" becomes "a\28b\29".
        Return Value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function
End Module
