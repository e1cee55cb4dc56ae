Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Security.AccessControl
Imports System.Xml.Serialization

''' <summary>
''' Class to create a 'node' that can be displayed in a Wpf Treeview or used to serialize to create permissions snapshot
''' </summary>
<Serializable> Public Class PermissionsTreeNode
    Implements INotifyPropertyChanged
    Implements IEquatable(Of PermissionsTreeNode)
    Implements IComparable(Of PermissionsTreeNode)
#Region " Enumeration Types "
    Public Enum PermissionsTreeNodeType
        DirectoryLoading = 1
        DirectoryComplete = 2
        DirectoryNotInheriting = 3
        User = 4
        Group = 5
        Computer = 6
        Unknown = 7
        Other = 8
        Allow = 9
        Deny = 10
        DirectoryError = 11
        ErrorInformation = 12
        DisabledUser = 13
        DisabledComputer = 14
    End Enum

#End Region
#Region " Private Variables "
    ''' <summary>
    ''' Starts empty, but the setter accepts Nothing. PermissionsCount allows for that; FilterStatus
    ''' does not.
    ''' </summary>
    Private _Children As New ObjectModel.ObservableCollection(Of PermissionsTreeNode)
    ''' <summary>
    ''' Not serialized, so after deserialization every node's Parent is Nothing until it is
    ''' reassigned.
    ''' </summary>
    <NonSerialized> Private _Parent As PermissionsTreeNode
    Private _FromGroup As String = String.Empty
    Private _Type As PermissionsTreeNodeType
    ''' <summary>
    ''' Cached text built from Type, IsPermissionsNode, AllowOrDeny and IsInherited. Not serialized;
    ''' after deserialization it is rebuilt on first read of TypeDisplayName.
    ''' </summary>
    <NonSerialized> Private _TypeDisplayName As String = String.Empty
    Private _AllowOrDeny As Boolean?
    Private _DisplayText As String = String.Empty
    Private _FullPath As String = String.Empty
    Private _Owner As String = String.Empty
    Private _RelativePath As String = String.Empty
    <NonSerialized> Private _IsLoading As Boolean
    Private _Permissions As FileSystemRights
    ''' <summary>
    ''' These two caches are filled on first read from _Permissions and _ApplyTo. Neither setter
    ''' clears them, so set Permissions and ApplyTo before anything reads SimplePermission or
    ''' SimplePermissionsDescription.
    ''' </summary>
    <NonSerialized> Private _SimplePermissionsDescription As String = String.Empty
    <NonSerialized> Private _SimplePermission As Generic.List(Of PermissionsReporter.SimplePermission)
    Private _Principal As SecurityPrincipalDetails
    Private _IsPermissionsNode As Boolean
    Private _IsInherited As Boolean
    Private _ApplyTo As PermissionsReporter.ApplyToOption
    Private _NumberOfChildrenNotInheriting As Integer
    <NonSerialized> Private _IsExpanded As Boolean
    <NonSerialized> Private _IsSelected As Boolean
    <NonSerialized> Private _SubstitutePathUsed As Boolean
    <NonSerialized> Private _SubstitutePath As String = String.Empty
    Private _FilterStatus As FilterItem.FilterMatchStatus
    Private _FilterStatusDetails As String = String.Empty

#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Child nodes (may be other directories or permission entries)
    ''' </summary>
    Public Property Children() As ObjectModel.ObservableCollection(Of PermissionsTreeNode)
        Get
            Return _Children
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of PermissionsTreeNode))
            _Children = value
        End Set
    End Property

    ''' <summary>
    ''' Counts only direct children flagged as permission nodes. Subdirectories and deeper
    ''' descendants are not counted.
    ''' </summary>
    Public ReadOnly Property PermissionsCount() As Integer
        Get
            Dim returnValue As Integer = 0
            If Me.Children IsNot Nothing Then
                For Each Item In Me.Children
                    If Item.IsPermissionsNode Then returnValue += 1
                Next
            End If
            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Optional - if child is subfolder, this is the parent node
    ''' </summary>
    Public Property Parent() As PermissionsTreeNode
        Get
            Return _Parent
        End Get
        Set(ByVal value As PermissionsTreeNode)
            _Parent = value
        End Set
    End Property
    ''' <summary>
    ''' For information purposes - if the permission is not from the specific object itself but from a parent object,
    ''' this will state where the permission is from (e.g. from a share on a server)
    ''' </summary>
    Public Property FromGroup() As String
        Get
            ' The getter never returns an empty string. An unset value reads back as "N/A", and
            ' writing that back stores the literal text.
            If String.IsNullOrEmpty(_FromGroup) Then
                Return "N/A"
            Else
                Return _FromGroup
            End If
        End Get
        Set(ByVal value As String)
            _FromGroup = value
        End Set
    End Property

    ''' <summary>
    ''' The node type (directory, allow/deny permission, user, group etc). This can trigger UI events for display (icons/text/colour)
    ''' </summary>
    Public Property Type() As PermissionsTreeNodeType
        Get
            Return _Type
        End Get
        Set(ByVal value As PermissionsTreeNodeType)
            _Type = value
            ' in order to provide a more meaningful type description, the existing AllowOrDeny and IsInherited properties
            ' are used + node type to determine more detailed type
            Me._TypeDisplayName = GetNodeTypeDescription()
            OnPropertyChanged("Type")
            OnPropertyChanged("TypeDisplayName")
        End Set

    End Property
    Public ReadOnly Property TypeDisplayName() As String
        Get
            If String.IsNullOrEmpty(Me._TypeDisplayName) Then Me._TypeDisplayName = GetNodeTypeDescription()
            Return _TypeDisplayName

        End Get

    End Property
    ''' <summary>
    ''' Allows permission denies or allows access
    ''' 'True' = allow, 'False' = deny, 'Nothing' means unknown (not set)
    ''' </summary>
    Public Property AllowOrDeny As Boolean?
        Get
            Return _AllowOrDeny
        End Get
        Set(ByVal value As Boolean?)
            _AllowOrDeny = value
            ' This refreshes the cached description but raises no PropertyChanged, so a bound view
            ' only picks up the new text after another change.
            _TypeDisplayName = GetNodeTypeDescription()
        End Set
    End Property
    Public ReadOnly Property AllowOrDenyDescription As String
        Get
            ' Value throws InvalidOperationException when AllowOrDeny is Nothing, so it must be
            ' set before this is read. The permission constructor sets it to False.
            If AllowOrDeny.Value Then
                Return "Allow"
            Else
                Return "Deny"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Displays line of text (specifically may be a permission entry or a path)
    ''' </summary>
    Public Property DisplayText() As String
        Get
            Return _DisplayText
        End Get
        Set(ByVal value As String)
            _DisplayText = value
        End Set
    End Property

    ''' <summary>
    ''' The full filesystem path or UNC address
    ''' </summary>
    Public Property FullPath() As String
        Get
            Return _FullPath
        End Get
        Set(ByVal value As String)
            _FullPath = value
        End Set
    End Property

    Public Property Owner() As String
        Get
            Return _Owner
        End Get
        Set(ByVal value As String)
            _Owner = value
            OnPropertyChanged("Owner")
        End Set
    End Property

    ''' <summary>
    ''' If being used to display filepaths in treeview, where all nodes have same common start path, this ensures the common path is a 'relative' value
    ''' </summary>
    Public Property RelativePath() As String
        Get
            Return _RelativePath
        End Get
        Set(ByVal value As String)
            _RelativePath = value
        End Set
    End Property

    Public Property IsLoading() As Boolean
        Get
            Return _IsLoading
        End Get
        Set(ByVal value As Boolean)
            _IsLoading = value
            OnPropertyChanged("IsLoading")
        End Set
    End Property

    ''' <summary>
    ''' The advanced permissions taken together to give the resultant permission
    ''' </summary>
    Public Property Permissions() As FileSystemRights
        Get
            Return _Permissions
        End Get
        Set(ByVal value As FileSystemRights)
            _Permissions = value
        End Set
    End Property
    ''' <summary>
    ''' A more 'friendly' simple permission designed for non-technical users (i.e. Read, Write, Modify, FullControl)
    ''' </summary>
    Public ReadOnly Property SimplePermissionsDescription() As String
        Get
            If String.IsNullOrEmpty(Me._SimplePermissionsDescription) Then
                Me._SimplePermissionsDescription = PermissionsReporter.GetSimplePermissionsDescriptionFromList(Me.SimplePermission)
            End If
            Return _SimplePermissionsDescription
        End Get
    End Property

    Public ReadOnly Property SimplePermission() As Generic.List(Of PermissionsReporter.SimplePermission)
        Get
            If _SimplePermission Is Nothing Then _SimplePermission = PermissionsReporter.GetSimplePermission(Me._Permissions, Me._ApplyTo)
            Return _SimplePermission
        End Get
    End Property
    ''' <summary>
    ''' The user/group that has permissions
    ''' </summary>
    Public Property Principal() As SecurityPrincipalDetails
        Get
            ' Created on first read, so the getter never returns Nothing. Equals relies on this
            ' when it reads Principal.Sid.
            If _Principal Is Nothing Then _Principal = New SecurityPrincipalDetails
            Return _Principal
        End Get
        Set(ByVal value As SecurityPrincipalDetails)
            _Principal = value
        End Set
    End Property

    ''' <summary>
    ''' Flags the node as being just a permission node (which is determined to be just above a user/group/computer node)
    ''' </summary>
    Public Property IsPermissionsNode() As Boolean
        Get
            Return _IsPermissionsNode
        End Get
        Set(ByVal value As Boolean)
            _IsPermissionsNode = value
        End Set
    End Property

    ''' <summary>
    ''' Flags whether the permission or directory is inherited from a parent object
    ''' </summary>
    Public Property IsInherited() As Boolean
        Get
            Return _IsInherited
        End Get
        Set(ByVal value As Boolean)
            _IsInherited = value
        End Set
    End Property

    ''' <summary>
    ''' The objects the permission applies to (this folder, subfolders and/or files)
    ''' </summary>
    Public Property ApplyTo() As PermissionsReporter.ApplyToOption
        Get
            Return _ApplyTo
        End Get
        Set(ByVal value As PermissionsReporter.ApplyToOption)
            _ApplyTo = value
        End Set
    End Property
    Public ReadOnly Property ApplyToDisplayText() As String
        Get
            Return PermissionsReporter.GetApplyToDescription(_ApplyTo)
        End Get
    End Property

    Public Property NumberOfChildrenNotInheriting() As Integer
        Get
            Return _NumberOfChildrenNotInheriting
        End Get
        Set(ByVal value As Integer)
            _NumberOfChildrenNotInheriting = value
            OnPropertyChanged("NumberOfChildrenNotInheriting")

        End Set
    End Property

    ''' <summary>
    ''' Used to ensure the treeview is properly expanded and scrolled into view
    ''' </summary>
    Public Property IsExpanded() As Boolean
        Get
            Return _IsExpanded
        End Get
        Set(ByVal value As Boolean)
            _IsExpanded = value
            OnPropertyChanged("IsExpanded")
        End Set
    End Property

    ''' <summary>
    ''' Used to ensure the treeview is properly expanded and scrolled into view
    ''' </summary>
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            _IsSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property

    Public Property SubstitutePathUsed() As Boolean
        Get
            Return _SubstitutePathUsed
        End Get
        Set(ByVal value As Boolean)
            _SubstitutePathUsed = value
        End Set
    End Property
    Public Property SubstitutePath() As String
        Get
            'If not using a substitute path, return the full path
            If SubstitutePathUsed Then Return _SubstitutePath Else Return _FullPath
        End Get
        Set(ByVal value As String)
            _SubstitutePath = value
        End Set
    End Property


    Public Property FilterStatus() As FilterItem.FilterMatchStatus
        Get
            Return _FilterStatus
        End Get
        Set(ByVal value As FilterItem.FilterMatchStatus)
            _FilterStatus = value
            ' The status is copied down only from a permission node to its user, group or computer
            ' children. A directory node does not pass its status on to subfolders. Each child
            ' raises its own FilterStatus change.
            If Me.IsPermissionsNode Then
                For Each Item In Me.Children
                    Item.FilterStatus = value
                Next
            End If
            OnPropertyChanged("FilterStatus")

        End Set
    End Property
    Public Property FilterStatusDetails() As String
        Get
            Return _FilterStatusDetails
        End Get
        Set(ByVal value As String)
            _FilterStatusDetails = value
            OnPropertyChanged("FilterStatusDetails")
        End Set
    End Property
    Public ReadOnly Property AdvancedPermissionsDescription As String
        Get
            Dim returnText As String = String.Empty

            ' Throws when AllowOrDeny is Nothing, as in AllowOrDenyDescription. Only entries
            ' flagged allow or deny are listed.
            For Each item In PermissionsReporter.GetAssignedAdvancedPermissions(Me._Permissions, Me.AllowOrDeny.Value)
                If item.Allow Or item.Deny Then
                    returnText &= item.DisplayName & ", "
                End If
            Next
            ' Removes the trailing separator, for example "Read, Write, " becomes "Read, Write".
            ' With no entries the result is empty.
            Return returnText.Trim.TrimEnd(","c)
        End Get
    End Property
#End Region

#Region " Events, Constructors and Methods "

    ''' <summary>
    ''' Marking the event NonSerialized keeps its subscribers, such as the view, out of the
    ''' serialized graph.
    ''' </summary>
    <NonSerialized> Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal PropertyName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    Private Function GetNodeTypeDescription() As String
        If IsPermissionsNode Then
            ' With a nullable, Nothing = True evaluates to Nothing, which If treats as False. A
            ' permission node with AllowOrDeny unset is therefore described as "Deny Permission".
            If AllowOrDeny = True Then
                Return "Allow Permission"
            Else
                Return "Deny Permission"
            End If
        Else
            Select Case Type
                Case PermissionsTreeNodeType.DirectoryComplete
                    If Not IsInherited Then
                        Return "Directory (not inheriting)"
                    Else
                        Return "Directory"
                    End If
                Case PermissionsTreeNodeType.DirectoryError
                    Return "Directory (errors encountered)"
                Case PermissionsTreeNodeType.DirectoryLoading
                    Return "Directory (loading)"
                Case PermissionsTreeNodeType.DirectoryNotInheriting
                    Return "Directory (not inheriting)"
                Case PermissionsTreeNodeType.ErrorInformation
                    Return "Error Details"
                Case Else
                    Return "Unrecognised Type"
            End Select
        End If
    End Function
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Type is assigned before IsPermissionsNode, so the description cached by the Type setter is
    ''' computed as for a non-permission node.
    ''' </summary>
    Public Sub New(ByVal Text As String, ByVal Path As String, ByVal NodeType As PermissionsTreeNodeType, ByVal IsPermission As Boolean)
        MyBase.New()
        Me.DisplayText = Text
        Me.FullPath = Path
        Me.Type = NodeType
        Me.IsPermissionsNode = IsPermission
        ' Assigns the field directly, bypassing the setter, so the cached description is not
        ' recomputed here.
        If IsPermission Then _AllowOrDeny = False
    End Sub

    ''' <summary>
    ''' Path and display text are not compared. The same entry found on two folders compares equal.
    ''' other must not be Nothing.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As PermissionsTreeNode) As Boolean Implements IEquatable(Of PermissionsTreeNode).Equals
        If Me.Type = other.Type AndAlso
            Me.Permissions = other.Permissions AndAlso
            Me.Principal.Sid = other.Principal.Sid AndAlso
            Me.IsPermissionsNode = other.IsPermissionsNode Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Sorts by path ignoring case, using the current culture, with display text as a tie-break.
    ''' For example, "C:\a" sorts before "c:\B", and nodes that share a path sort by DisplayText.
    ''' </summary>
    Public Overloads Function CompareTo(other As PermissionsTreeNode) As Integer Implements IComparable(Of PermissionsTreeNode).CompareTo
        If String.Compare(Me.FullPath, other.FullPath, True) = 0 Then
            Return String.Compare(Me.DisplayText, other.DisplayText, True)
        Else
            Return String.Compare(Me.FullPath, other.FullPath, True)
        End If
    End Function

#End Region

End Class
