' Stand-in for Windows' ADSI-based System.DirectoryServices, which Mono cannot run here (its own
' leaves DirectoryEntry.Guid, Invoke and InvokeSet unimplemented). It holds only the members that
' SeltaZo calls, behaving as they do on Windows, and hands every request on to Mono's
' Novell.Directory.Ldap.
Imports Novell.Directory.Ldap
Imports Novell.Directory.Ldap.Controls

Friend Module Bytes
    ''' <summary>
    ''' Copies Novell's SByte() values to the Byte() that callers expect, and back.
    ''' </summary>
    Friend Function Recast(Of T)(ByVal Source As Array) As T()
        Dim Target(Buffer.ByteLength(Source) - 1) As T
        Buffer.BlockCopy(Source, 0, Target, 0, Target.Length)
        Return Target
    End Function
End Module

Public Enum SearchScope
    Base
    OneLevel
    Subtree
End Enum

Public Enum SortDirection
    Ascending
    Descending
End Enum

Public Class SortOption
    Public Sub New(ByVal PropertyName As String, ByVal Direction As SortDirection)
        Me.PropertyName = PropertyName
        Me.Direction = Direction
    End Sub

    Public Property PropertyName As String
    Public Property Direction As SortDirection
End Class

''' <summary>
''' An object in the directory, bound by a path LDAP://host[:port]/DN, LDAP://DN (the server
''' then comes from the LDAP_SERVER setting, by default localhost:389) or LDAP://&lt;GUID=...&gt;.
''' Its attributes are read on first use; writes wait for CommitChanges.
''' </summary>
Public Class DirectoryEntry
    Friend ReadOnly Username As String
    Friend ReadOnly Password As String
    Friend ReadOnly Server As String
    Friend ReadOnly Prefix As String
    Friend DN As String
    Private Loaded As PropertyCollection
    Private NewClass As String
    Private ReadOnly Changes As New List(Of LdapModification)
    Private Shared ReadOnly Connections As New Dictionary(Of String, LdapConnection)

    Public Sub New(ByVal Path As String, ByVal Username As String, ByVal Password As String)
        Me.Path = Path
        Me.Username = Username
        Me.Password = Password
        DN = Path.Substring("LDAP://".Length)
        Dim Slash As Integer = DN.IndexOf("/"c)
        If Slash > 0 AndAlso Not DN.Substring(0, Slash).Contains("=") Then
            Server = DN.Substring(0, Slash)
            DN = DN.Substring(Slash + 1)
        Else
            Server = If(Environment.GetEnvironmentVariable("LDAP_SERVER"), "localhost:389")
        End If
        Prefix = Path.Substring(0, Path.Length - DN.Length)
    End Sub

    Public ReadOnly Property Path As String

    Public ReadOnly Property Guid As Guid
        Get
            Return New Guid(CType(Properties("objectGUID")(0), Byte()))
        End Get
    End Property

    Public ReadOnly Property Properties As PropertyCollection
        Get
            If IsNothing(Loaded) Then
                Dim Connection As LdapConnection = Connect()
                Dim Entry As LdapEntry = Connection.Read(DN)
                DN = Entry.DN
                Loaded = New PropertyCollection(Me, Connection, Entry)
            End If
            Return Loaded
        End Get
    End Property

    Public ReadOnly Property Children As DirectoryEntries
        Get
            Return New DirectoryEntries(Me)
        End Get
    End Property

    ''' <summary>
    ''' One bound connection for each server and credentials, kept for the process: Novell's
    ''' Disconnect races with its own reader thread.
    ''' </summary>
    Friend Function Connect() As LdapConnection
        Dim Key As String = Server & vbNullChar & Username & vbNullChar & Password
        SyncLock Connections
            If Not Connections.ContainsKey(Key) OrElse Not Connections(Key).Connected Then
                Dim Parts() As String = Server.Split(":"c)
                Dim Connection As New LdapConnection
                Connection.Connect(Parts(0), If(Parts.Length > 1, CInt(Parts(1)), LdapConnection.DEFAULT_PORT))
                Connection.Bind(LdapConnection.Ldap_V3, Username, Password)
                Connections(Key) = Connection
            End If
            Return Connections(Key)
        End SyncLock
    End Function

    Friend Function NewChild(ByVal Name As String, ByVal SchemaClassName As String) As DirectoryEntry
        Dim Child As New DirectoryEntry(Prefix & Name & "," & CStr(Properties("distinguishedName")(0)), Username, Password)
        Child.NewClass = SchemaClassName
        Child.Loaded = New PropertyCollection(Child, Nothing, Nothing)
        Return Child
    End Function

    Friend Sub Change(ByVal Operation As Integer, ByVal Name As String, ByVal Value As Object)
        Dim Attribute As New LdapAttribute(Name)
        If TypeOf Value Is Byte() Then
            Attribute.addValue(Recast(Of SByte)(Value))
        ElseIf Not IsNothing(Value) Then
            Attribute.addValue(CStr(Value))
        End If
        Changes.Add(New LdapModification(Operation, Attribute))
    End Sub

    ''' <summary>
    ''' Adds a new entry with its class and the values set so far, or writes the changes of an
    ''' existing one. The attributes are read again on their next use.
    ''' </summary>
    Public Sub CommitChanges()
        If Not IsNothing(NewClass) Then
            Dim Attributes As New LdapAttributeSet
            Attributes.Add(New LdapAttribute("objectClass", NewClass))
            For Each Modification As LdapModification In Changes
                Attributes.Add(Modification.Attribute)
            Next
            Connect().Add(New LdapEntry(DN, Attributes))
            NewClass = Nothing
        ElseIf Changes.Count > 0 Then
            Connect().Modify(DN, Changes.ToArray)
        End If
        Changes.Clear()
        Loaded = Nothing
    End Sub

    Public Sub InvokeSet(ByVal PropertyName As String, ByVal ParamArray Args() As Object)
        Properties(PropertyName).Value = Args(0)
    End Sub

    ''' <summary>
    ''' Serves SetPassword: the directory takes the password as the quoted UTF-16LE unicodePwd.
    ''' </summary>
    Public Function Invoke(ByVal MethodName As String, ByVal ParamArray Args() As Object) As Object
        If MethodName.ToLower <> "setpassword" Then Throw New NotSupportedException(MethodName)
        Properties("unicodePwd").Value = Text.Encoding.Unicode.GetBytes("""" & CStr(Args(0)) & """")
        CommitChanges()
        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes the object and everything below it, through the tree delete control.
    ''' </summary>
    Public Sub DeleteTree()
        Dim Constraints As New LdapConstraints
        Constraints.setControls(New LdapControl("1.2.840.113556.1.4.805", True, Nothing))
        Connect().Delete(DN, Constraints)
    End Sub
End Class

Public Class DirectoryEntries
    Private ReadOnly Parent As DirectoryEntry

    Friend Sub New(ByVal Parent As DirectoryEntry)
        Me.Parent = Parent
    End Sub

    ''' <summary>
    ''' A new child, for example "CN=Name", that exists once its CommitChanges has run.
    ''' </summary>
    Public Function Add(ByVal Name As String, ByVal SchemaClassName As String) As DirectoryEntry
        Return Parent.NewChild(Name, SchemaClassName)
    End Function
End Class

''' <summary>
''' The attributes of an entry or a search result by name, in any case; a name the object lacks
''' gives an empty collection.
''' </summary>
Public Class PropertyCollection
    Private ReadOnly Owner As DirectoryEntry
    Private ReadOnly Items As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)
    ' Each attribute's syntax from the server's schema, read once.
    Private Shared Syntaxes As Dictionary(Of String, String)

    Friend Sub New(ByVal Owner As DirectoryEntry, ByVal Connection As LdapConnection, ByVal Entry As LdapEntry)
        Me.Owner = Owner
        If IsNothing(Entry) Then Return
        For Each Attribute As LdapAttribute In Entry.getAttributeSet
            Items(Attribute.Name) = New PropertyValueCollection(Owner, Attribute.Name, Values(Connection, Attribute))
        Next
    End Sub

    Default Public ReadOnly Property Item(ByVal Name As String) As PropertyValueCollection
        Get
            If Not Items.ContainsKey(Name) Then
                Items(Name) = New PropertyValueCollection(Owner, Name, New List(Of Object))
            End If
            Return Items(Name)
        End Get
    End Property

    ''' <summary>
    ''' Values typed by their syntax, as ADSI types them: Integer as Int32, Large integer as Int64,
    ''' Boolean as Boolean, Octet string and SID as Byte(), the rest as String.
    ''' </summary>
    Private Shared Function Values(ByVal Connection As LdapConnection, ByVal Attribute As LdapAttribute) As List(Of Object)
        If IsNothing(Syntaxes) Then
            Dim Found As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each Definition As String In Connection.Read(Connection.GetSchemaDN, {"attributeTypes"}).getAttribute("attributeTypes").StringValueArray
                Dim Match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Definition, "NAME '([^']+)'.* SYNTAX '?([0-9.]+)")
                Found(Match.Groups(1).Value) = Match.Groups(2).Value
            Next
            Syntaxes = Found
        End If
        Dim Syntax As String = Nothing
        Syntaxes.TryGetValue(Attribute.Name, Syntax)
        Dim Items As New List(Of Object)
        For i As Integer = 0 To Attribute.size - 1
            Select Case Syntax
                Case "1.3.6.1.4.1.1466.115.121.1.27"
                    Items.Add(CInt(Attribute.StringValueArray(i)))
                Case "1.2.840.113556.1.4.906"
                    Items.Add(CLng(Attribute.StringValueArray(i)))
                Case "1.3.6.1.4.1.1466.115.121.1.7"
                    Items.Add(Attribute.StringValueArray(i) = "TRUE")
                Case "1.3.6.1.4.1.1466.115.121.1.40", "1.2.840.113556.1.4.907"
                    Items.Add(Recast(Of Byte)(Attribute.ByteValueArray(i)))
                Case Else
                    Items.Add(Attribute.StringValueArray(i))
            End Select
        Next
        Return Items
    End Function
End Class

''' <summary>
''' The values of one attribute. Setting, adding, removing and clearing them are written by the
''' entry's CommitChanges.
''' </summary>
Public Class PropertyValueCollection
    Inherits List(Of Object)
    Private ReadOnly Owner As DirectoryEntry
    Private ReadOnly Name As String

    Friend Sub New(ByVal Owner As DirectoryEntry, ByVal Name As String, ByVal Values As List(Of Object))
        MyBase.New(Values)
        Me.Owner = Owner
        Me.Name = Name
    End Sub

    Public WriteOnly Property Value As Object
        Set(ByVal Value As Object)
            MyBase.Clear()
            MyBase.Add(Value)
            Owner.Change(LdapModification.REPLACE, Name, Value)
        End Set
    End Property

    Public Shadows Sub Add(ByVal Value As Object)
        MyBase.Add(Value)
        Owner.Change(LdapModification.ADD, Name, Value)
    End Sub

    Public Shadows Sub Remove(ByVal Value As Object)
        MyBase.Remove(Value)
        Owner.Change(LdapModification.DELETE, Name, Value)
    End Sub

    ''' <summary>
    ''' Removes every value; an attribute that has none is left alone, as the directory refuses
    ''' to delete what is not there.
    ''' </summary>
    Public Shadows Sub Clear()
        If Count > 0 Then Owner.Change(LdapModification.DELETE, Name, Nothing)
        MyBase.Clear()
    End Sub
End Class

Public Class DirectorySearcher
    Private ReadOnly SearchRoot As DirectoryEntry

    Public Sub New(ByVal SearchRoot As DirectoryEntry)
        Me.SearchRoot = SearchRoot
    End Sub

    Public Property Filter As String = "(objectClass=*)"
    Public Property SearchScope As SearchScope = SearchScope.Subtree
    Public Property Sort As SortOption
    ''' <summary>
    ''' The most results returned; 0 leaves the limit to the server.
    ''' </summary>
    Public Property SizeLimit As Integer
    ''' <summary>
    ''' Kept for the callers; the results come in one search.
    ''' </summary>
    Public Property PageSize As Integer

    Public Function FindOne() As SearchResult
        Dim Results As SearchResultCollection = Find(1)
        If Results.Count = 0 Then Return Nothing
        Return Results(0)
    End Function

    Public Function FindAll() As SearchResultCollection
        Return Find(SizeLimit)
    End Function

    ''' <summary>
    ''' Search continuation references are skipped, and once the size limit is reached the
    ''' results so far are returned.
    ''' </summary>
    Private Function Find(ByVal Limit As Integer) As SearchResultCollection
        Dim Results As New SearchResultCollection
        Dim Connection As LdapConnection = SearchRoot.Connect()
        Dim Constraints As New LdapSearchConstraints
        Constraints.MaxResults = Limit
        If Not IsNothing(Sort) Then
            Constraints.setControls(New LdapSortControl(New LdapSortKey(Sort.PropertyName, Sort.Direction = SortDirection.Descending), True))
        End If
        Dim Found As LdapSearchResults = Connection.Search(SearchRoot.DN, SearchScope, Filter, Nothing, False, Constraints)
        ' The limit is kept here as well, since Samba's server ignores it.
        While Found.hasMore AndAlso (Limit = 0 OrElse Results.Count < Limit)
            Try
                Results.Add(New SearchResult(SearchRoot, Connection, Found.next))
            Catch Ex As LdapReferralException
            End Try
        End While
        Connection.Abandon(Found)
        Return Results
    End Function
End Class

Public Class SearchResultCollection
    Inherits List(Of SearchResult)
End Class

''' <summary>
''' One found object; its path has the same form as the search root's, and its entry the same
''' credentials.
''' </summary>
Public Class SearchResult
    Private ReadOnly SearchRoot As DirectoryEntry

    Friend Sub New(ByVal SearchRoot As DirectoryEntry, ByVal Connection As LdapConnection, ByVal Entry As LdapEntry)
        Me.SearchRoot = SearchRoot
        Path = SearchRoot.Prefix & Entry.DN
        Properties = New PropertyCollection(Nothing, Connection, Entry)
    End Sub

    Public ReadOnly Property Path As String
    Public ReadOnly Property Properties As PropertyCollection

    Public Function GetDirectoryEntry() As DirectoryEntry
        Return New DirectoryEntry(Path, SearchRoot.Username, SearchRoot.Password)
    End Function
End Class
