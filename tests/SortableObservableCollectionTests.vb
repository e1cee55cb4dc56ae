Imports System.Collections.Specialized
Imports Prinovan.NtfsPermissions
Imports Xunit

Public Class SortableObservableCollectionTests

    <Fact>
    Public Sub SortTellsBoundViewsOfTheNewOrder()
        Dim Items As New SortableObservableCollection(Of String) From {"b", "c", "a"}
        Dim Actions As New List(Of NotifyCollectionChangedAction)
        AddHandler Items.CollectionChanged, Sub(s, e) Actions.Add(e.Action)
        Items.Sort()
        Assert.Equal({"a", "b", "c"}, Items)
        Assert.Equal(NotifyCollectionChangedAction.Reset, Assert.Single(Actions))
    End Sub

End Class
