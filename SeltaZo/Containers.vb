' Lists the containers directly below a directory location, covering container, builtinDomain and
' organizationalUnit objects. List runs ListCategory once per category. Each run is a one-level
' search that builds ContainersListItem rows itself rather than through ADT. List then merges the
' three lists and sorts them by Name, and because each category catches its own errors, one failed
' search does not stop the other two from being returned.
Imports System.DirectoryServices

Public Class Containers

    ''' <summary>
    ''' Nothing as the path makes ListCategory start from the default directory entry.
    ''' </summary>
    Public Function List() As List(Of ContainersListItem)
        Return List(Nothing)
    End Function

    ''' <summary>
    ''' Sorting after the merge puts the three categories together in Name order, replacing each
    ''' search's own CN order. List.Sort is not stable, so items with equal names may swap places.
    ''' </summary>
    Public Function List(ByVal Path As String) As List(Of ContainersListItem)
        Dim Items As List(Of ContainersListItem) = ListCategory(Path, "container")
        Items.AddRange(ListCategory(Path, "builtinDomain"))
        Items.AddRange(ListCategory(Path, "organizationalUnit"))

        Items.Sort(AddressOf CompareItems)

        Return Items
    End Function

    ''' <summary>
    ''' String.CompareTo compares by the current culture. n1.Name must not be Nothing, since
    ''' CompareTo is called on it.
    ''' </summary>
    Private Shared Function CompareItems(ByVal n1 As ContainersListItem, ByVal n2 As ContainersListItem) As Integer
        Return n1.Name.CompareTo(n2.Name)
    End Function

    Private Function ListCategory(ByVal objectCategory As String) As List(Of ContainersListItem)
        Return ListCategory(Nothing, objectCategory)
    End Function

    Private Function ListCategory(ByVal Path As String, ByVal objectCategory As String) As List(Of ContainersListItem)
        Dim Items As New List(Of ContainersListItem)
        Try

            Dim Entry As DirectoryEntry
            If IsNothing(Path) Then
                Entry = AD.GetDirectoryEntry
            Else
                Entry = AD.GetDirectoryEntry(Path)
            End If

            Dim Searcher As New DirectorySearcher(Entry)
            Searcher.Filter = "(objectCategory=" & objectCategory & ")"
            ' OneLevel returns only the direct children of Entry, so nested units need another
            ' call with the child's Path.
            Searcher.SearchScope = SearchScope.OneLevel
            Searcher.Sort = New SortOption("CN", SortDirection.Ascending)

            For Each ADObject As SearchResult In Searcher.FindAll
                Dim Item As New ContainersListItem
                Item.Guid = ADObject.GetDirectoryEntry.Guid.ToString
                Item.Path = ADObject.GetDirectoryEntry.Path
                ' Type keeps the category string exactly as it was passed, such as
                ' "builtinDomain". The check below lowercases it, so "organizationalUnit" still
                ' matches.
                Item.Type = objectCategory
                If objectCategory.ToLower = "organizationalunit" Then
                    Item.Name = CStr(AD.GetProperty(ADObject, "OU"))
                Else
                    Item.Name = CStr(AD.GetProperty(ADObject, "CN"))
                End If
                Items.Add(Item)
            Next

        Catch Ex As Exception

        End Try
        Return Items
    End Function

End Class

''' <summary>
''' Holds one container row. Its ADAttribute tags also let ADT(Of ContainersListItem) fill Guid,
''' Name and Path by reflection.
''' </summary>
Public Class ContainersListItem

    <ADAttribute("Guid")> _
    Public Property [Guid]() As String
        Get
            Return m_Guid
        End Get
        Set(ByVal value As String)
            m_Guid = value
        End Set
    End Property
    Private m_Guid As String

    ''' <summary>
    ''' When ADT fills this item, Name comes from CN even for organisational units, while ListCategory
    ''' reads OU for those.
    ''' </summary>
    <ADAttribute("CN")> _
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property
    Private m_Name As String

    ''' <summary>
    ''' Untagged, so ADT leaves it empty, and only ListCategory sets it.
    ''' </summary>
    Public Property Type() As String
        Get
            Return m_Type
        End Get
        Set(ByVal value As String)
            m_Type = value
        End Set
    End Property
    Private m_Type As String

    <ADAttribute("Path")> _
    Public Property Path() As String
        Get
            Return m_Path
        End Get
        Set(ByVal value As String)
            m_Path = value
        End Set
    End Property
    Private m_Path As String

End Class
