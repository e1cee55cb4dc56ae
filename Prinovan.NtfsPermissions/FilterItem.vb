' Represents one node of a tree of filter conditions. A group node holds an ordered Children list,
' and a leaf node holds a TargetProperty, a PropertyOperator and a Value. Each node's
' OperatorToPrevious joins it to the sibling before it, which is how GetFullFilterDescription
' renders the tree as text with <GROUP> markers. Parent links and LastOperator are excluded from
' XML, so a tree returned by LoadFromFile has no Parent set until FixParents or FixIndexes runs.
' After children are inserted, removed or moved, FixIndexes renumbers them and FixOperator
' restores a missing joining operator.
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization

<Serializable>
<XmlInclude(GetType(AdvancedPermission))>
<XmlInclude(GetType(PermissionsReporter.SimplePermission)), XmlInclude(GetType(PermissionsReporter.ApplyToOption)), XmlInclude(GetType(PermissionsReporter.GroupScopeOption))>
Public Class FilterItem
    Implements INotifyPropertyChanged

#Region " Public Enums "
    ''' <summary>
    ''' None makes DisplayTextWithOperator print no joining word. FixIndexes leaves None only at
    ''' index 0 of a group and replaces it with AndOperator at every later index.
    ''' </summary>
    Public Enum FilterCombinationOperator
        None
        AndOperator
        OrOperator
    End Enum

    Public Enum FilterMatchStatus
        Unknown
        MatchesFilter
        ChildMatchesFilter
        DoesNotMatchFilter
        CheckingFilter
        SiblingMatchesFilter
        ParentGroupMatchesFilter
    End Enum
#End Region

#Region " Member Variables "
    Private _Index As Integer
    Private _IsGroup As Boolean
    Private _IsRoot As Boolean
    Private _OverrideDisplayText As String
    ''' <summary>
    ''' Holds an operator taken off a leaf when it became the first child, so FixOperator can give
    ''' it back if the item later moves to a non-zero index.
    ''' </summary>
    Private _LastOperator As FilterCombinationOperator
    Private _OperatorToPrevious As FilterCombinationOperator

    'for groups only
    Private _Children As ObservableCollection(Of FilterItem)

    'for filters only
    Private _TargetProperty As FilterTargetProperty
    Private _Parent As FilterItem
    Private _PropertyOperator As FilterPropertyOperator
    Private _Value As FilterValue

    Private _RequiredVersionString As String

    'ui state
    Private _IsSelected As Boolean
    Private _IsExpanded As Boolean
#End Region

    ''' <summary>
    ''' Children is created here so that a new item, including one built by XmlSerializer or
    ''' DeepCopyRecursive, can be iterated and added to without a null check.
    ''' </summary>
    Public Sub New()
        LastOperator = FilterCombinationOperator.None
        Children = New ObservableCollection(Of FilterItem)
    End Sub

    Private Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

#Region " Public Shared Functions "
    ''' <summary>
    ''' Recursive calls pass False, so an empty nested group adds nothing instead of "No filter
    ''' specified". Every item is followed by a space, so for root children [A, B with OrOperator]
    ''' the result is "A OR B ", where A and B stand for each item's DisplayText.
    ''' </summary>
    Public Shared Function GetFullFilterDescription(RootFilterItem As FilterItem, FirstCall As Boolean) As String
        If FirstCall Then
            ' Children is checked for Nothing only on the first call; the loop below assumes it is
            ' set for every nested group.
            If RootFilterItem.Children Is Nothing OrElse RootFilterItem.Children.Count = 0 Then
                Return "No filter specified"
            End If
        End If

        Dim CurrentDescription As String = String.Empty
        For i As Integer = 0 To RootFilterItem.Children.Count - 1
            If RootFilterItem.Children(i).IsGroup = True Then
                CurrentDescription = CurrentDescription & "<GROUP> " & RootFilterItem.Children(i).DisplayTextWithOperator & " "
                CurrentDescription = CurrentDescription & GetFullFilterDescription(RootFilterItem.Children(i), False)
                CurrentDescription = CurrentDescription & "</GROUP> "
            Else
                CurrentDescription = CurrentDescription & RootFilterItem.Children(i).DisplayTextWithOperator & " "
            End If
        Next

        Return CurrentDescription
    End Function

    Public Function GetDeepCopy() As FilterItem
        Return DeepCopyRecursive(Me)
    End Function

    ''' <summary>
    ''' Works on one level only and does not descend into nested groups. For example, deleting the
    ''' first of [X, Y(AND), Z(None)] leaves [Y, Z]: Y moves its AND into LastOperator and gets None
    ''' at index 0, and Z gets AND at index 1.
    ''' </summary>
    Public Shared Sub FixIndexes(Parent As FilterItem)
        If Parent.Children.Count > 0 Then
            'fix last operator of first item in the group
            If Parent.Children(0).IsGroup = False Then
                ' The operator must be copied before it is cleared on the next line; reversing the
                ' two steps would lose it. A group at index 0 keeps its operator.
                Parent.Children(0).LastOperator = Parent.Children(0).OperatorToPrevious
                Parent.Children(0).OperatorToPrevious = FilterItem.FilterCombinationOperator.None
            End If

            'fix all other indexes in the group
            For i As Integer = 0 To Parent.Children.Count - 1
                Parent.Children(i).Index = i
                Parent.Children(i).Parent = Parent

                'fix any operators which have not been set
                If i <> 0 Then
                    If Parent.Children(i).OperatorToPrevious = FilterCombinationOperator.None Then
                        Parent.Children(i).OperatorToPrevious = FilterCombinationOperator.AndOperator
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Relies on Index being current, so call it after FixIndexes. An item at index 0, or one that
    ''' already has an operator, is left unchanged.
    ''' </summary>
    Public Shared Sub FixOperator(SelectedItem As FilterItem)
        ' make sure there is an operator set
        If SelectedItem.Index <> 0 Then
            If SelectedItem.OperatorToPrevious = FilterCombinationOperator.None Then
                'use the last selected operator, or default to AND
                If SelectedItem.LastOperator = FilterCombinationOperator.None Then
                    SelectedItem.OperatorToPrevious = FilterCombinationOperator.AndOperator
                Else
                    SelectedItem.OperatorToPrevious = SelectedItem.LastOperator
                End If
            End If
        End If
    End Sub
#End Region

#Region " Private Functions "
    ''' <summary>
    ''' TargetProperty, Value and PropertyOperator are rebuilt as new instances from their fields.
    ''' LastOperator, IsSelected and IsExpanded are not copied, and the returned root's Parent stays
    ''' Nothing; only the children get their new parent.
    ''' </summary>
    Private Function DeepCopyRecursive(CurrentItem As FilterItem) As FilterItem
        Dim NewItem As New FilterItem

        'copy all simple props 
        NewItem.OverrideDisplayText = CurrentItem.OverrideDisplayText
        NewItem.Index = CurrentItem.Index
        NewItem.IsGroup = CurrentItem.IsGroup
        NewItem.IsRoot = CurrentItem.IsRoot
        NewItem.RequiredVersionString = CurrentItem.RequiredVersionString

        ' copy all complex objects
        NewItem.OperatorToPrevious = CurrentItem.OperatorToPrevious

        If CurrentItem.TargetProperty IsNot Nothing Then
            NewItem.TargetProperty = New FilterTargetProperty With {.Type = CurrentItem.TargetProperty.Type}
        End If
        If CurrentItem.Value IsNot Nothing Then
            NewItem.Value = New FilterValue With {.Options = CurrentItem.Value.Options, .RawValue = CurrentItem.Value.RawValue}
        End If
        If CurrentItem.PropertyOperator IsNot Nothing Then
            NewItem.PropertyOperator = New FilterPropertyOperator With {.Type = CurrentItem.PropertyOperator.Type}
        End If

        ' loop through children
        For Each c In CurrentItem.Children
            Dim NewChild = DeepCopyRecursive(c)
            NewChild.Parent = NewItem
            NewItem.Children.Add(NewChild)
        Next

        Return NewItem
    End Function

    ''' <summary>
    ''' Sets Parent through the whole tree without touching Index or operators. It is needed after
    ''' LoadFromFile, because Parent is not saved to XML.
    ''' </summary>
    Public Sub FixParents()
        FixParentsRecursive(Me)
    End Sub

    Private Sub FixParentsRecursive(Root As FilterItem)
        If Root.Children IsNot Nothing Then
            For Each c In Root.Children
                c.Parent = Root
                FixParentsRecursive(c)
            Next
        End If
    End Sub

#Region " Save To XML / Load From XML "
    ''' <summary>
    ''' FileMode.Create replaces any existing file. The XmlInclude attributes on the class make
    ''' those types known to this serializer.
    ''' </summary>
    Public Sub SaveToFile(FilePath As String)
        Using WriteStream As New FileStream(FilePath, FileMode.Create)
            Dim Writer As XmlSerializer = New XmlSerializer(GetType(FilterItem))
            Writer.Serialize(WriteStream, Me)
        End Using
    End Sub

    ''' <summary>
    ''' Exceptions from opening the file or deserializing it reach the caller. The result has Parent
    ''' Nothing and LastOperator None throughout.
    ''' </summary>
    Public Shared Function LoadFromFile(FilePath As String) As FilterItem
        Using ReadStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Dim Reader As New XmlSerializer(GetType(FilterItem))
            Return CType(Reader.Deserialize(ReadStream), FilterItem)
        End Using
    End Function
#End Region

#End Region

#Region " Public Properties "
    Public Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property

    Public Property IsGroup As Boolean
        Get
            Return _IsGroup
        End Get
        Set(value As Boolean)
            _IsGroup = value
        End Set
    End Property

    Public Property IsRoot As Boolean
        Get
            Return _IsRoot
        End Get
        Set(value As Boolean)
            _IsRoot = value
        End Set
    End Property

    Public Property OverrideDisplayText As String
        Get
            Return _OverrideDisplayText
        End Get
        Set(value As String)
            _OverrideDisplayText = value
        End Set
    End Property

    <XmlIgnore>
    Public Property LastOperator As FilterCombinationOperator
        Get
            Return _LastOperator
        End Get
        Set(value As FilterCombinationOperator)
            _LastOperator = value
        End Set
    End Property

    ''' <summary>
    ''' OverrideDisplayText wins when it is set. Otherwise all three parts are needed, so a group
    ''' without an override yields an empty string. When both expansion flags are set, the
    ''' direct-members text is chosen because it is tested first. The operator label is lower-cased,
    ''' so Is becomes "&lt;target&gt; is &lt;value&gt;".
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            If String.IsNullOrEmpty(OverrideDisplayText) Then
                If TargetProperty IsNot Nothing AndAlso PropertyOperator IsNot Nothing AndAlso Value IsNot Nothing Then
                    Dim GroupExpansion As String = String.Empty

                    If (Me.Value.Options And FilterValue.ValueOption.ExpandGroupMembership) = FilterValue.ValueOption.ExpandGroupMembership Then
                        GroupExpansion = " (also check direct group members)"
                    ElseIf (Me.Value.Options And FilterValue.ValueOption.ExpandNestedGroupMembership) = FilterValue.ValueOption.ExpandNestedGroupMembership Then
                        GroupExpansion = " (also check direct and nested group members)"
                    End If

                    Return Me.TargetProperty.DisplayText & " " & Me.PropertyOperator.DisplayText.ToLower & " " & Me.Value.DisplayText & GroupExpansion
                Else
                    Return String.Empty
                End If
            Else
                Return OverrideDisplayText
            End If
        End Get
    End Property

    Public ReadOnly Property DisplayTextWithOperator As String
        Get
            If OperatorToPrevious = FilterCombinationOperator.AndOperator Then
                Return "AND " & DisplayText
            ElseIf OperatorToPrevious = FilterCombinationOperator.OrOperator Then
                Return "OR " & DisplayText
            Else
                Return DisplayText
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter signals DisplayTextWithOperator, the text that depends on this value. Setters
    ''' that raise no event, such as Value or TargetProperty, do not refresh bound text.
    ''' </summary>
    Public Property OperatorToPrevious As FilterCombinationOperator
        Get
            Return _OperatorToPrevious
        End Get
        Set(value As FilterCombinationOperator)
            _OperatorToPrevious = value
            OnPropertyChanged("DisplayTextWithOperator")
        End Set
    End Property

    Public Property Children As ObservableCollection(Of FilterItem)
        Get
            Return _Children
        End Get
        Set(value As ObservableCollection(Of FilterItem))
            _Children = value
        End Set
    End Property


    Public Property TargetProperty As FilterTargetProperty
        Get
            Return _TargetProperty
        End Get
        Set(value As FilterTargetProperty)
            _TargetProperty = value
        End Set
    End Property

    ''' <summary>
    ''' Not written to XML, so after loading it is restored by FixParents or FixIndexes.
    ''' </summary>
    <XmlIgnore>
    Public Property Parent As FilterItem
        Get
            Return _Parent
        End Get
        Set(value As FilterItem)
            _Parent = value
        End Set
    End Property

    Public Property PropertyOperator As FilterPropertyOperator
        Get
            Return _PropertyOperator
        End Get
        Set(value As FilterPropertyOperator)
            _PropertyOperator = value
        End Set
    End Property

    Public Property Value As FilterValue
        Get
            Return _Value
        End Get
        Set(NewValue As FilterValue)
            _Value = NewValue
        End Set
    End Property

    ''' <summary>
    ''' The string is parsed again on every read: "1.2" gives Version 1.2, and a malformed string
    ''' makes the Version constructor throw.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property RequiredVersion As Version
        Get
            If String.IsNullOrWhiteSpace(RequiredVersionString) Then
                Return Nothing
            Else
                Return New Version(RequiredVersionString)
            End If
        End Get
    End Property

    Public Property RequiredVersionString As String
        Get
            Return _RequiredVersionString
        End Get
        Set(value As String)
            _RequiredVersionString = value
        End Set
    End Property

    ''' <summary>
    ''' IsSelected and IsExpanded are view state only; they are not saved and not copied by
    ''' GetDeepCopy.
    ''' </summary>
    <XmlIgnore>
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            _IsSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property

    <XmlIgnore>
    Public Property IsExpanded As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(value As Boolean)
            _IsExpanded = value
            OnPropertyChanged("IsExpanded")
        End Set
    End Property

#End Region


#Region " Events "
    ''' <summary>
    ''' NonSerialized keeps its subscribers, such as a bound window, out of a saved .ntpr report.
    ''' </summary>
    <NonSerialized> Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

End Class
