''' <summary>
''' Property-only attribute carrying an optional column name, column type and primary-key flag, all
''' settable through constructor arguments.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class OrmColumnDefinitionAttribute
    Inherits Attribute

    Public Property Name As String
    Public Property ColumnType As Type
    Public Property PrimaryKey As Boolean

    ''' <summary>
    ''' Every argument is optional, so a bare attribute gives an empty name, a Nothing type and
    ''' False.
    ''' </summary>
    Public Sub New(Optional Name As String = "",
                   Optional ColumnType As Type = Nothing,
                   Optional PrimaryKey As Boolean = False)
        Me.Name = Name
        Me.ColumnType = ColumnType
        Me.PrimaryKey = PrimaryKey
    End Sub

End Class
