''' <summary>
''' Marks an entity class as a table; a blank Name means the class's own name.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class OrmTableDefinitionAttribute
    Inherits Attribute

    Public Property Name As String

    Public Sub New(Optional Name As String = "")
        Me.Name = Name
    End Sub

End Class
