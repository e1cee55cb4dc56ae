' Pairs a permissions column type with a checked flag, taking its display text from a
' PermissionsColumn built for that type.
Imports Prinovan.NtfsPermissions

Public Class CheckableColumn
    Inherits CheckableItem

    Public Property ColumnType As PermissionsColumnType

    Public Sub New(column As PermissionsColumnType, [checked] As Boolean)
        Me.ColumnType = column
        Me.Checked = [checked]
        Me.DisplayText = New PermissionsColumn(column).DisplayText
    End Sub

End Class
