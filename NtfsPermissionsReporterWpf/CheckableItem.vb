' Holds one entry of a checkable list: a checked flag and its display text. Only Checked raises
' PropertyChanged, so a bound view refreshes when an item is ticked but not when its text changes.
' Items sort by DisplayText with String.Compare's default culture-aware, case-sensitive rule,
' while Equals ignores case, so "Share" and "share" are equal yet sort apart. CheckableShare adds
' UncPath and Description strings, and neither of them raises notifications.
Imports System.ComponentModel

Public Class CheckableItem
    Implements IComparable(Of CheckableItem), IEquatable(Of CheckableItem), INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _Checked As Boolean = False
    Private _DisplayText As String = String.Empty

    Public Property Checked As Boolean
        Get
            Return _Checked
        End Get
        Set(value As Boolean)
            _Checked = value
            ' The event fires on every set, even when the value is unchanged. The name passed must
            ' match the property name exactly, or bindings will not refresh.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Checked"))
        End Set
    End Property
    '############################################################################################
    '# The text for this entry in the checkable list
    '############################################################################################
    Public Property [DisplayText] As String
        Get
            Return _DisplayText
        End Get
        Set(value As String)
            _DisplayText = value
        End Set
    End Property
    '############################################################################################
    '# Compare one checkable item entry to another
    '############################################################################################
    Public Function CompareTo(other As CheckableItem) As Integer Implements IComparable(Of CheckableItem).CompareTo
        ' A Nothing DisplayText sorts before any string, e.g. Compare(Nothing, "A") is negative.
        Return String.Compare([DisplayText], other.DisplayText)
    End Function
    '############################################################################################
    '# Compare one checkable item entry to another
    '############################################################################################
    Public Overloads Function Equals(other As CheckableItem) As Boolean Implements IEquatable(Of CheckableItem).Equals
        ' The True argument makes the comparison ignore case, so "Data" and "DATA" compare as 0
        ' and count as equal.
        Return String.Compare([DisplayText], other.DisplayText, True) = 0
    End Function
End Class

Public Class CheckableShare
    Inherits CheckableItem

    Private _UncPath As String
    Private _Description As String

    Public Property [UncPath] As String
        Get
            Return _UncPath
        End Get
        Set(value As String)
            _UncPath = value
        End Set
    End Property

    Public Property [Description] As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property
End Class
