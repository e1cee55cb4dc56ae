Imports System.Collections.ObjectModel

<Serializable()>
Public Class SortableObservableCollection(Of t)
    Inherits ObservableCollection(Of t)

    ''' <summary>
    ''' Sorts the backing list in place with the default comparer for t, so no CollectionChanged
    ''' event is raised. It throws if Items is not a List(Of t).
    ''' </summary>
    Public Sub Sort()
        DirectCast(Items, List(Of t)).Sort()
    End Sub

End Class
