''' <summary>
''' Tags a property with the directory attribute that ADT fills it from. "Guid" and "Path" stand
''' for the entry's own GUID and path.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class ADAttribute
    Inherits Attribute

    Public Sub New(ByVal Name As String)
        Me.Name = Name
    End Sub

    Public ReadOnly Property Name As String
End Class
