' Runs directory searches through System.DirectoryServices and turns each result into a new T,
' filling T's public properties by reflection. A property takes part only if it carries a
' SeltaZo.ADAttribute, and that tag's Name picks the source. "guid" and "path" are read from the
' result's directory entry, and any other name goes to AD.GetProperty. List, ListAll and ListMails
' share this mapping loop and differ only in filter, scope and sort, while GetProperties fills a
' single T from a GUID and Count only counts matches. Every search reads its size limit from a
' freshly loaded Configuration and uses it as both SizeLimit and PageSize.
Imports System.DirectoryServices

''' <summary>
''' T needs a public parameterless constructor, because each result is created through
''' Activator.CreateInstance(Of T).
''' </summary>
Public Class ADT(Of T As New)
    ''' <summary>
    ''' Creates and loads a new Configuration on every call, so nothing is cached between searches.
    ''' </summary>
    Private Shared Function Settings() As SettingItems
        Return New Configuration().Load()
    End Function
    ''' <summary>
    ''' Subtree scope covers the base entry and all of its descendants. See List for how a Nothing
    ''' class or category shapes the filter.
    ''' </summary>
    Public Shared Function ListAll(ByVal objectClass As String, ByVal objectCategory As String, ByVal PropertySort As String) As List(Of T)
        Return List(objectClass, objectCategory, PropertySort, System.DirectoryServices.SearchScope.Subtree)
    End Function
    ''' <summary>
    ''' Returns the mapped items in PropertySort order. Any exception ends the search and returns
    ''' whatever was already added, so a failure can also come back as an empty list.
    ''' </summary>
    Public Shared Function List(ByVal objectClass As String, ByVal objectCategory As String, ByVal PropertySort As String, ByVal SearchScope As System.DirectoryServices.SearchScope) As List(Of T)
        Dim Items As New List(Of T)
        Try
            ' DoEvents here and between the loop steps lets the Windows Forms message queue run,
            ' which keeps the window responsive while a large result set is mapped.
            Application.DoEvents()
            Dim SearchSizeLimitBuffer As Integer = Settings.SearchSizeLimit

            Dim Entry As DirectoryEntry = AD.GetDirectoryEntry
            Dim Searcher As New DirectorySearcher(Entry)
            ' The same limit caps the number of results and sets the page size. A nonzero page
            ' size makes the searcher page through the results instead of stopping at the server's
            ' per-query limit.
            Searcher.SizeLimit = SearchSizeLimitBuffer
            Searcher.PageSize = SearchSizeLimitBuffer

            ' For example, objectClass "user" with objectCategory "person" gives
            ' (&(objectClass=user)(objectCategory=person)). When both are Nothing, no branch runs
            ' and the searcher keeps its default filter, which matches every object.
            If Not IsNothing(objectClass) And IsNothing(objectCategory) Then
                Searcher.Filter = "(objectClass=" & objectClass & ")"
            End If
            If IsNothing(objectClass) And Not IsNothing(objectCategory) Then
                Searcher.Filter = "(objectCategory=" & objectCategory & ")"
            End If
            If Not IsNothing(objectClass) And Not IsNothing(objectCategory) Then
                Searcher.Filter = "(&(objectClass=" & objectClass & ")(objectCategory=" & objectCategory & "))"
            End If

            If Not IsNothing(SearchScope) Then
                Searcher.SearchScope = SearchScope
            End If

            ' Sorting is done on a single attribute, in ascending order.
            Searcher.Sort = New SortOption(PropertySort, SortDirection.Ascending)

            For Each ADObject As SearchResult In Searcher.FindAll
                ' A fresh T is created for each result, so any property without a tag keeps
                ' whatever T's constructor set.
                Dim Item As T = Activator.CreateInstance(Of T)()

                Application.DoEvents()
                For Each ADAProperty As System.Reflection.PropertyInfo In Item.GetType().GetProperties
                    Application.DoEvents()
                    Dim ADAttributeName As String = String.Empty
                    For Each Tag As Object In [Attribute].GetCustomAttributes(ADAProperty)
                        Application.DoEvents()
                        ' Matches on the full type name, so only SeltaZo.ADAttribute counts,
                        ' and the first such tag on a property wins.
                        If Tag.GetType.ToString = "SeltaZo.ADAttribute" Then
                            ' Tag is typed Object, so Name is resolved by late binding at run
                            ' time.
                            ADAttributeName = Tag.Name
                            Exit For
                        End If
                    Next

                    ' Tag names are compared in lower case, so "Guid" and "GUID" both take the
                    ' guid branch. For example, ContainersListItem gets Guid and Path from the
                    ' entry, gets Name through AD.GetProperty with "CN", and has Type skipped.
                    Select Case ADAttributeName.ToLower
                        Case ""
                            ' Untagged properties are skipped, as in GetProperties.
                        Case "guid"
                            ' The GUID and the path come from the result's own directory entry,
                            ' not from AD.GetProperty.
                            ADAProperty.SetValue(Item, ADObject.GetDirectoryEntry.Guid.ToString, Nothing)
                        Case "path"
                            ADAProperty.SetValue(Item, ADObject.GetDirectoryEntry.Path, Nothing)
                        Case Else
                            Dim PropertyValue As Object = AD.GetProperty(ADObject, ADAttributeName)
                            ' A single string for a List(Of String) property is wrapped, as in GetProperties.
                            If TypeOf PropertyValue Is String AndAlso ADAProperty.PropertyType.ToString = "System.Collections.Generic.List`1[System.String]" Then PropertyValue = New List(Of String) From {CStr(PropertyValue)}
                            ' If the value does not fit the property type, SetValue throws and the
                            ' outer Catch ends the whole search. Only the items completed before
                            ' this one are returned.
                            ADAProperty.SetValue(Item, PropertyValue, Nothing)
                    End Select
                Next

                Application.DoEvents()
                Items.Add(Item)
            Next

        Catch Ex As Exception

        End Try
        Return Items
    End Function
    ''' <summary>
    ''' Value is used verbatim as the LDAP filter, for example (&amp;(objectClass=user)(sn=A*)), and
    ''' the scope is always subtree. Mapping and error handling match the other List overload.
    ''' </summary>
    Public Shared Function List(ByVal Value As String, ByVal PropertySort As String) As List(Of T)
        Dim Items As New List(Of T)
        Try
            Application.DoEvents()
            Dim SearchSizeLimitBuffer As Integer = Settings.SearchSizeLimit

            Dim Entry As DirectoryEntry = AD.GetDirectoryEntry
            Dim Searcher As New DirectorySearcher(Entry)
            Searcher.SizeLimit = SearchSizeLimitBuffer
            Searcher.PageSize = SearchSizeLimitBuffer
            Searcher.Filter = Value
            Searcher.SearchScope = SearchScope.Subtree
            Searcher.Sort = New SortOption(PropertySort, SortDirection.Ascending)
            For Each ADObject As SearchResult In Searcher.FindAll
                Dim Item As T = Activator.CreateInstance(Of T)()
                Application.DoEvents()
                For Each ADAProperty As System.Reflection.PropertyInfo In Item.GetType().GetProperties
                    Application.DoEvents()
                    Dim ADAttributeName As String = String.Empty
                    For Each Tag As Object In [Attribute].GetCustomAttributes(ADAProperty)
                        Application.DoEvents()
                        If Tag.GetType.ToString = "SeltaZo.ADAttribute" Then
                            ADAttributeName = Tag.Name
                            Exit For
                        End If
                    Next

                    Select Case ADAttributeName.ToLower
                        Case ""
                            ' Untagged properties are skipped, as in GetProperties.
                        Case "guid"
                            ADAProperty.SetValue(Item, ADObject.GetDirectoryEntry.Guid.ToString, Nothing)
                        Case "path"
                            ADAProperty.SetValue(Item, ADObject.GetDirectoryEntry.Path, Nothing)
                        Case Else
                            Dim PropertyValue As Object = AD.GetProperty(ADObject, ADAttributeName)
                            ' A single string for a List(Of String) property is wrapped, as in GetProperties.
                            If TypeOf PropertyValue Is String AndAlso ADAProperty.PropertyType.ToString = "System.Collections.Generic.List`1[System.String]" Then PropertyValue = New List(Of String) From {CStr(PropertyValue)}
                            ADAProperty.SetValue(Item, PropertyValue, Nothing)
                    End Select
                Next

                Application.DoEvents()
                Items.Add(Item)
            Next

        Catch Ex As Exception

        End Try
        Return Items
    End Function
    ''' <summary>
    ''' Unlike the list methods, this method does not catch exceptions, so they reach the caller.
    ''' strPath is passed to AD.GetDirectoryEntry anew for every tagged property, so a type with
    ''' three tags makes three such calls.
    ''' </summary>
    Public Shared Function GetProperties(ByVal Guid As String) As T
        Dim strPath As String = AD.ConvertGuidToPath(Guid)
        Dim Item As T = Activator.CreateInstance(Of T)()
        For Each ADAProperty As System.Reflection.PropertyInfo In Item.GetType().GetProperties
            Application.DoEvents()
            Dim ADAttributeName As String = String.Empty
            For Each Tag As Object In [Attribute].GetCustomAttributes(ADAProperty)
                Application.DoEvents()
                If Tag.GetType.ToString = "SeltaZo.ADAttribute" Then
                    ADAttributeName = Tag.Name
                    Exit For
                End If
            Next
            ' Untagged properties are left as the constructor set them.
            If ADAttributeName <> String.Empty Then
                Select Case ADAttributeName.ToLower
                    Case "guid"
                        ADAProperty.SetValue(Item, AD.GetDirectoryEntry(strPath).Guid.ToString, Nothing)
                    Case "path"
                        ADAProperty.SetValue(Item, AD.GetDirectoryEntry(strPath).Path, Nothing)
                    Case Else
                        Dim value As Object = AD.GetProperty(AD.GetDirectoryEntry(strPath), ADAttributeName)
                        If ADAProperty.PropertyType.ToString = "System.Collections.Generic.List`1[System.String]" Then
                            ' A Nothing value leaves a List(Of String) property untouched rather
                            ' than clearing it, while properties of any other type receive
                            ' Nothing.
                            If Not IsNothing(value) Then
                                ' A lone string becomes a one-element list, so "x" gives {"x"}.
                                ' Any other value is assigned as it is.
                                If value.GetType.ToString = "System.String" Then
                                    Dim BufferItems As New List(Of String)
                                    BufferItems.Add(CStr(value))
                                    ADAProperty.SetValue(Item, BufferItems, Nothing)
                                Else
                                    ADAProperty.SetValue(Item, value, Nothing)
                                End If
                            End If
                        Else
                            ADAProperty.SetValue(Item, value, Nothing)
                        End If
                End Select
            End If
        Next
        Return Item
    End Function
    ''' <summary>
    ''' Filter is used as given, in subtree scope. The method returns 0 both when nothing matches
    ''' and when any step throws, so the caller cannot tell the two apart.
    ''' </summary>
    Public Shared Function Count(ByVal Filter As String) As Long
        Try
            Dim SearchSizeLimitBuffer As Integer = Settings.SearchSizeLimit

            Dim Entry As DirectoryEntry = AD.GetDirectoryEntry
            Dim Searcher As New DirectorySearcher(Entry)
            Searcher.SizeLimit = SearchSizeLimitBuffer
            Searcher.PageSize = SearchSizeLimitBuffer
            Searcher.Filter = Filter
            Searcher.SearchScope = SearchScope.Subtree

            Dim ADObjects As SearchResultCollection = Searcher.FindAll

            ' With a positive size limit the collection holds at most that many results, so the
            ' count is capped at SearchSizeLimit.
            Return ADObjects.Count
        Catch Ex As Exception

        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Lists user objects that have any mailNickname value, sorted by CN, and maps them into T with
    ''' the same loop the List methods use.
    ''' </summary>
    Public Shared Function ListMails() As List(Of T)
        Dim Items As New List(Of T)
        Try
            Application.DoEvents()
            Dim SearchSizeLimitBuffer As Integer = Settings.SearchSizeLimit

            Dim Entry As DirectoryEntry = AD.GetDirectoryEntry
            Dim Searcher As New DirectorySearcher(Entry)
            Searcher.SizeLimit = SearchSizeLimitBuffer
            Searcher.PageSize = SearchSizeLimitBuffer
            Searcher.Filter = "(&(mailnickname=*)(objectClass=user))"
            Searcher.SearchScope = SearchScope.Subtree
            Searcher.Sort = New SortOption("CN", SortDirection.Ascending)
            For Each ADObject As SearchResult In Searcher.FindAll
                Dim Item As T = Activator.CreateInstance(Of T)()
                Application.DoEvents()
                For Each ADAProperty As System.Reflection.PropertyInfo In Item.GetType().GetProperties
                    Application.DoEvents()
                    Dim ADAttributeName As String = String.Empty
                    For Each Tag As Object In [Attribute].GetCustomAttributes(ADAProperty)
                        Application.DoEvents()
                        If Tag.GetType.ToString = "SeltaZo.ADAttribute" Then
                            ADAttributeName = Tag.Name
                            Exit For
                        End If
                    Next

                    Select Case ADAttributeName.ToLower
                        Case ""
                            ' Untagged properties are skipped, as in GetProperties.
                        Case "guid"
                            ADAProperty.SetValue(Item, ADObject.GetDirectoryEntry.Guid.ToString, Nothing)
                        Case "path"
                            ADAProperty.SetValue(Item, ADObject.GetDirectoryEntry.Path, Nothing)
                        Case Else
                            Dim PropertyValue As Object = AD.GetProperty(ADObject, ADAttributeName)
                            ' A single string for a List(Of String) property is wrapped, as in GetProperties.
                            If TypeOf PropertyValue Is String AndAlso ADAProperty.PropertyType.ToString = "System.Collections.Generic.List`1[System.String]" Then PropertyValue = New List(Of String) From {CStr(PropertyValue)}
                            ADAProperty.SetValue(Item, PropertyValue, Nothing)
                    End Select
                Next

                Application.DoEvents()
                Items.Add(Item)
            Next

        Catch Ex As Exception

        End Try
        Return Items
    End Function
End Class
