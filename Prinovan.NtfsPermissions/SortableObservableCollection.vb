Imports System.Collections.ObjectModel

<Serializable()>
Public Class SortableObservableCollection(Of t)
    Inherits ObservableCollection(Of t)

    ''' <summary>
    ''' Sorts the backing list in place with the default comparer for t, then raises a Reset so
    ''' that bound views show the new order. It throws if Items is not a List(Of t).
    ''' </summary>
    Public Sub Sort()
        DirectCast(Items, List(Of t)).Sort()
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

End Class
