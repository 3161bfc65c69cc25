''' <summary>
''' Reads the settings from SeltaZo.xml, which ships beside the library, on every call.
''' </summary>
Public Class Configuration
    Public Function Load() As SettingItems
        Dim File As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Configuration).Assembly.Location), "SeltaZo.xml")
        Using Reader As New IO.StreamReader(File)
            Return CType(New Xml.Serialization.XmlSerializer(GetType(SettingItems)).Deserialize(Reader), SettingItems)
        End Using
    End Function
End Class

Public Class SettingItems
    ''' <summary>
    ''' The directory root that every search starts from, for example LDAP://DC=example,DC=com.
    ''' </summary>
    Public Property Root As String
    Public Property UserName As String
    Public Property Password As String
    ''' <summary>
    ''' The most results one search returns; 0 leaves the limit to the server.
    ''' </summary>
    Public Property SearchSizeLimit As Integer
End Class
