''' <summary>
''' On a List(Of Child) property: LocalKey is the parent's column, ForeignKey the child's.
''' Several on one property make a composite key.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)>
Public Class OrmForeignKeyAttribute
    Inherits Attribute

    Public Property LocalKey As String
    Public Property ForeignKey As String

    Public Sub New(LocalKey As String, ForeignKey As String)
        Me.LocalKey = LocalKey
        Me.ForeignKey = ForeignKey
    End Sub

End Class
