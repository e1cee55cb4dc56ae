Imports System.Collections.Specialized
Imports Prinovan.NtfsPermissions
Imports Xunit

Public Class SortableObservableCollectionTests

    ''' <summary>
    ''' The engine's collection and PrinovanWpfCommon's, the one that the WPF lists bind to.
    ''' </summary>
    <Fact>
    Public Sub SortTellsBoundViewsOfTheNewOrder()
        ' Both collection types are checked the same way: each must sort in place and then raise
        ' exactly one Reset. That Reset tells bound views to re-read the whole list rather than
        ' track single moves.
        Dim Items As New SortableObservableCollection(Of String) From {"b", "c", "a"}
        Dim WpfItems As New Prinovan.WpfCommon.SortableObservableCollection(Of String) From {"b", "c", "a"}
        Dim Actions As New List(Of NotifyCollectionChangedAction)
        AddHandler Items.CollectionChanged, Sub(s, e) Actions.Add(e.Action)
        AddHandler WpfItems.CollectionChanged, Sub(s, e) Actions.Add(e.Action)
        Items.Sort()
        WpfItems.Sort()
        Assert.Equal({"a", "b", "c"}, Items)
        Assert.Equal({"a", "b", "c"}, WpfItems)
        Assert.Equal(Enumerable.Repeat(NotifyCollectionChangedAction.Reset, 2), Actions)
    End Sub

End Class
