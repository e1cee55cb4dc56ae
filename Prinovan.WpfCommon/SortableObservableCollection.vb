Imports System.Collections.ObjectModel

''' <summary>
''' Observable collection that supports the ability to be sorted
''' </summary>
Public Class SortableObservableCollection(Of t)
    Inherits ObservableCollection(Of t)

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sort the collection
    ''' </summary>
    Public Sub Sort()
        ' The cast depends on the parameterless constructor, which backs Items with a List(Of
        ' t).
        Dim SortableList As List(Of t) = DirectCast(Me.Items, List(Of t))
        ' The inner list is sorted directly, so a Reset tells bound views of the new order.
        SortableList.Sort()
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

End Class
