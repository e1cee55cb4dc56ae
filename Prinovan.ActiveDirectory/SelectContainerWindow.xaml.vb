' Lets the user browse an Active Directory domain as a lazily loaded tree of containers,
' organizational units and builtin domain objects, and returns one distinguished name or a list of
' checked ones. When the window loads, a background thread resolves the domain, the controller and
' the root entry, then hands a root node to the UI thread. That handler starts a second thread to
' fetch the root's children. Each later expansion of an unloaded node repeats that fetch on its
' own thread, and a UI-thread completion handler re-enables the window. The caller reads
' SelectedContainer or SelectedContainers after DialogResult becomes True.
Imports System.Collections.ObjectModel
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Threading
Imports System.Windows

''' <summary>
''' Provides a user selection dialog for selecting an AD container or multiple containers.
''' </summary>
Friend Class SelectContainerWindow

    ''' <summary>
    ''' InitialLoad fills in DomainName when it is left blank, and the loaders read all four
    ''' settings from worker threads. A blank Username leaves the LDAP binds in LoadAdNodes without
    ''' explicit credentials.
    ''' </summary>
    Friend Property DomainName As String
    Friend Property Password As String
    Friend Property Username As String
    Friend Property DomainController As String
    ''' <summary>
    ''' SelectedContainer is set only in single selection mode; SelectedContainers is set only in
    ''' multiple selection mode, when OK is clicked.
    ''' </summary>
    Friend Property SelectedContainer As String
    Friend Property SelectedContainers As List(Of String)
    Friend Property Description As String

    ''' <summary>
    ''' The flag is passed to every AdTreeNode as it is created, so it must be set before the window
    ''' loads.
    ''' </summary>
    Friend Property AllowMultipleSelection As Boolean
    ''' <summary>
    ''' When True, results carry the raw distinguished name; otherwise each forward slash appears
    ''' escaped as "\/".
    ''' </summary>
    Friend Property DoNotEscapeAdsiChars As Boolean

    Sub New()
        Me.Description = String.Empty
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The window is disabled before the thread starts so the user cannot act on an empty tree.
    ''' IsBackground lets the process exit even if the lookup is still running.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        If Not String.IsNullOrEmpty(Me.Description) Then
            Me.TitleLbl.Text = Me.Description
        End If
        DisableWindow()
        Dim t = New Thread(AddressOf InitialLoad)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Runs off the UI thread, so it touches no controls and reports both success and failure
    ''' through InitialLoadFinished.
    ''' </summary>
    Private Sub InitialLoad()
        Try
            If String.IsNullOrWhiteSpace(DomainName) Then
                DomainName = DomainInfo.GetLocalDomainName()
            End If
            ' The resolved values are written back to the properties, so every later bind in
            ' LoadAdNodes goes to this same controller.
            If String.IsNullOrWhiteSpace(DomainController) Then
                DomainController = DomainInfo.GetSingleDomainController(DomainName, Username, Password)
            End If
            Dim RootNode = New AdTreeNode(AllowMultipleSelection)
            Dim RootDomain As Domain = Nothing
            ' The root distinguished name is read from the domain object's own directory entry
            ' rather than built from DomainName.
            RootDomain = Domain.GetDomain(DomainInfo.GetDomainContext(DomainName, Username, Password))
            Using RootDe = RootDomain.GetDirectoryEntry()
                RootNode.RawDistinguishedName = RootDe.Properties("distinguishedName").Value
                ' A bare slash would split the LDAP path built in LoadAdNodes, so
                ' "OU=Sales/East,DC=corp,DC=example" becomes "OU=Sales\/East,DC=corp,DC=example".
                RootNode.DistinguishedName = RootNode.RawDistinguishedName.Replace("/", "\/")
            End Using
            RootNode.DisplayName = DomainName
            RootNode.Type = DomainInfo.AdObjectType.Domain
            InitialLoadFinished(RootNode, Nothing)
        Catch ex As Exception
            ' Only the message text crosses to the UI thread, where it is shown in an error box.
            InitialLoadFinished(Nothing, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On a worker thread CheckAccess is False, so the method re-invokes itself synchronously
    ''' through the dispatcher. The IsLoaded check drops the result if the window has already
    ''' closed.
    ''' </summary>
    Private Sub InitialLoadFinished(RootNode As AdTreeNode, ErrorMessage As String)
        If Me.CheckAccess() Then
            If Me.IsLoaded Then
                Try
                    If String.IsNullOrWhiteSpace(ErrorMessage) Then
                        ' A single "Loading..." placeholder gives the root an expander and makes
                        ' Children.Count > 0 for AdTree_Expanded. LoadFinished later replaces it.
                        RootNode.Children.Add(New AdTreeNode(Me.AllowMultipleSelection) With {.DisplayName = "Loading..."})
                        Dim RootList = New ObservableCollection(Of AdTreeNode)
                        RootList.Add(RootNode)
                        Me.AdTree.ItemsSource = RootList
                        Dim NodeLoadTask = New Thread(AddressOf LoadAdNodes)
                        NodeLoadTask.Start(RootNode)
                    Else
                        MessageBox.Show("The domain tree load could not be completed due to the following error: " & _
                                        ErrorMessage, "Error Encountered During Initial Load", MessageBoxButton.OK, _
                                        MessageBoxImage.Error)
                        ' Setting DialogResult closes the dialog with a False result.
                        Me.DialogResult = False
                    End If
                Catch ex As Exception
                    MessageBox.Show("Error: " & ex.ToString)
                Finally
                    Me.EnableWindow()
                End Try
            End If
        Else
            Me.Dispatcher.Invoke(New Action(Of AdTreeNode, String)(AddressOf InitialLoadFinished), RootNode, ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' The node arrives as Object because a parameterized thread start passes one Object argument.
    ''' The method builds child nodes into a private list and changes the bound tree only through
    ''' LoadFinished on the UI thread.
    ''' </summary>
    Private Sub LoadAdNodes(RootNodeObject As Object)
        Dim RootNode = CType(RootNodeObject, AdTreeNode)
        Dim ChildCollection As New List(Of AdTreeNode)
        Try
            ' The bind goes to port 389 with Secure authentication, and explicit credentials are
            ' set only when Username is not blank.
            Using RootDe = New DirectoryEntry("LDAP://" & Me.DomainController & ":389/" & RootNode.DistinguishedName)
                RootDe.AuthenticationType = DirectoryServices.AuthenticationTypes.Secure
                If Not String.IsNullOrWhiteSpace(Me.Username) _
                Then
                    RootDe.Username = Me.Username
                    RootDe.Password = Me.Password
                End If
                Using Searcher = New DirectorySearcher(RootDe)
                    ' A page size makes the search paged, so results beyond a server's per-query
                    ' size limit are still returned. CacheResults False avoids keeping them all in
                    ' memory.
                    Searcher.PageSize = 1000
                    Searcher.CacheResults = False
                    ' OneLevel returns only direct children, so each fetch loads exactly one level
                    ' of the tree.
                    Searcher.SearchScope = SearchScope.OneLevel
                    Searcher.PropertiesToLoad.AddRange(New String() {"name", "distinguishedName", "objectClass"})
                    ' The filter keeps objects of any of the three container classes and drops
                    ' group policy containers, even though those also carry the container class.
                    Searcher.Filter = "(&(|(objectClass=container)" & _
                                           "(objectClass=organizationalUnit)(objectClass=builtinDomain))" & _
                                       "(!objectClass=groupPolicyContainer))" 'Ignore "Group Policy Objects" container.
                    Using SearchResults = Searcher.FindAll()
                        If SearchResults IsNot Nothing Then
                            For Each sr As SearchResult In SearchResults
                                Dim ChildNode = New AdTreeNode(Me.AllowMultipleSelection)
                                If sr.Properties.Contains("distinguishedName") Then
                                    ChildNode.RawDistinguishedName = sr.Properties("distinguishedName")(0)
                                    ChildNode.DistinguishedName = ChildNode.RawDistinguishedName.Replace("/", "\/")
                                    If sr.Properties.Contains("name") Then
                                        ChildNode.DisplayName = sr.Properties("name")(0)
                                    Else
                                        ' When "name" is absent, the display name falls back to
                                        ' the CN taken from the escaped distinguished name.
                                        ChildNode.DisplayName = Paths.GetCnFromDistinguishedName(ChildNode.DistinguishedName)
                                    End If
                                    ' The type stays Unknown when none of the three classes
                                    ' appears. Otherwise the first matching value wins; for
                                    ' example, "top", "organizationalUnit" gives OrgUnit.
                                    ChildNode.Type = DomainInfo.AdObjectType.Unknown
                                    If sr.Properties.Contains("objectClass") Then
                                        For Each oc As String In sr.Properties("objectClass")
                                            If oc = "container" Then
                                                ChildNode.Type = DomainInfo.AdObjectType.Container
                                                Exit For
                                            ElseIf oc = "organizationalUnit" Then
                                                ChildNode.Type = DomainInfo.AdObjectType.OrgUnit
                                                Exit For
                                            ElseIf oc = "builtinDomain" Then
                                                'The builtinDomain is "built-into" the domain rather than created as an actual container object.
                                                ChildNode.Type = DomainInfo.AdObjectType.Container
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    'Check if we need to put a dummy node or if we can safely leave it empty.
                                    Using ChildDe = New DirectoryEntry("LDAP://" & Me.DomainController & ":389/" & ChildNode.DistinguishedName)
                                        ChildDe.AuthenticationType = DirectoryServices.AuthenticationTypes.Secure
                                        If Not String.IsNullOrWhiteSpace(Me.Username) _
                                        Then
                                            ChildDe.Username = Me.Username
                                            ChildDe.Password = Me.Password
                                        End If
                                        ' The same searcher, with its OneLevel scope and filter,
                                        ' is pointed at the child. Only whether any result exists
                                        ' matters, so at most one placeholder is added. Expanding
                                        ' a node with n children therefore runs n + 1 searches.
                                        Searcher.SearchRoot = ChildDe
                                        Using ChildSearchResults = Searcher.FindAll()
                                            If ChildSearchResults IsNot Nothing Then
                                                For Each csr In ChildSearchResults
                                                    ChildNode.Children.Add(New AdTreeNode(Me.AllowMultipleSelection) _
                                                                               With {.DisplayName = "Loading..."})
                                                    Exit For
                                                Next
                                            End If
                                        End Using
                                    End Using
                                Else
                                    ' The node is still listed but has no DistinguishedName, so
                                    ' OKBtn_Click rejects it as a single selection.
                                    ChildNode.DisplayName = "Error: No distinguished name found on container/OU"
                                End If
                                ChildCollection.Add(ChildNode)
                            Next
                        End If
                    End Using
                End Using
            End Using
            ' Sort uses the default comparer for AdTreeNode.
            ChildCollection.Sort()
            ' Loaded is set only on success. After an error the node keeps its placeholder and
            ' Loaded stays False, so collapsing and expanding it again retries the fetch.
            RootNode.Loaded = True
            LoadFinished(True, Nothing, RootNode, ChildCollection)
        Catch ex As Exception
            LoadFinished(False, "The following error was encountered whilst trying to load the domain objects: " & _
                ex.Message, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' On failure Node and NewChildren are Nothing and only the message is shown. Either way the
    ''' window is re-enabled in Finally.
    ''' </summary>
    Private Sub LoadFinished(Success As Boolean, Message As String, Node As AdTreeNode, NewChildren As List(Of AdTreeNode))
        If Me.CheckAccess Then
            If Me.IsLoaded Then
                Try
                    If Success Then
                        ' Clear removes the "Loading..." placeholder before the fetched children
                        ' are added.
                        Node.Children.Clear()
                        For a = 0 To NewChildren.Count - 1
                            Node.Children.Add(NewChildren(a))
                        Next
                    Else
                        MessageBox.Show(Message, "Error Encountered During Load", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                Catch ex As Exception
                    MessageBox.Show("Error adding completed node to tree: " & ex.Message, "Error Encountered During Node Add", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Finally
                    Me.EnableWindow()
                End Try
            End If
        Else
            Me.Dispatcher.Invoke(New Action(Of Boolean, String, AdTreeNode, List(Of AdTreeNode))(AddressOf LoadFinished), Success, Message, Node, NewChildren)
        End If
    End Sub

    Private Sub EnableWindow()
        Me.IsEnabled = True
        Me.ProgBar.Visibility = Windows.Visibility.Collapsed
        Me.StatusLbl.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub DisableWindow()
        Me.IsEnabled = False
        Me.StatusLbl.Visibility = Windows.Visibility.Visible
        Me.ProgBar.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Expanded bubbles from nested items, so OriginalSource identifies which TreeViewItem opened,
    ''' and its DataContext is the bound AdTreeNode. Nodes with no children never trigger a fetch,
    ''' and neither do nodes that are already loaded.
    ''' </summary>
    Private Sub AdTree_Expanded(sender As Object, e As RoutedEventArgs)
        Try
            Dim tvi = CType(e.OriginalSource, Controls.TreeViewItem)
            Dim Node = CType(tvi.DataContext, AdTreeNode)
            If (Not Node.Loaded) AndAlso (Node.Children.Count > 0) Then
                DisableWindow()
                Dim NodeLoadTask As New Thread(AddressOf LoadAdNodes)
                NodeLoadTask.Start(Node)
            End If
        Catch ex As Exception
            MessageBox.Show("Error collecting information from expanded node: " & ex.Message, "Node Expand Error", MessageBoxButton.OK, MessageBoxImage.Error)
            EnableWindow()
        End Try
    End Sub

    ''' <summary>
    ''' In multiple mode the whole tree is walked for checked nodes, and at least one is required.
    ''' In single mode the highlighted node is used.
    ''' </summary>
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click
        If Me.AllowMultipleSelection Then
            Dim ContainerList = New List(Of String)
            Dim RootNodes = CType(Me.AdTree.ItemsSource, ObservableCollection(Of AdTreeNode))
            If RootNodes IsNot Nothing Then
                ' The walk runs only when there is exactly one root, the domain node set by
                ' InitialLoadFinished.
                If RootNodes.Count = 1 Then
                    GetCheckedRecursive(RootNodes(0), ContainerList)
                    If ContainerList.Count > 0 Then
                        Me.SelectedContainers = ContainerList
                        Me.DialogResult = True
                    Else
                        MessageBox.Show("Please select at least one container from the domain tree before clicking OK", "No Node Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                End If
            End If
        Else
            ' Placeholder and error nodes have no distinguished name, so this check rejects them.
            If (Me.AdTree.SelectedItem Is Nothing) OrElse (String.IsNullOrWhiteSpace(DirectCast(Me.AdTree.SelectedItem, AdTreeNode).DistinguishedName)) Then
                MessageBox.Show("Please select a container from the domain tree before clicking OK", "No Node Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                SingleContainerSelected()
            End If
        End If
    End Sub

    Private Sub SingleContainerSelected()
        If Me.DoNotEscapeAdsiChars Then
            Me.SelectedContainer = DirectCast(Me.AdTree.SelectedItem, AdTreeNode).RawDistinguishedName
        Else
            Me.SelectedContainer = DirectCast(Me.AdTree.SelectedItem, AdTreeNode).DistinguishedName
        End If
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' The walk is depth-first with the parent first, so a checked root with a checked child yields
    ''' [root, child]. A node that was never expanded contributes only its placeholder child.
    ''' </summary>
    Private Sub GetCheckedRecursive(Node As AdTreeNode, CurrentList As List(Of String))
        If Node.IsChecked Then
            If Me.DoNotEscapeAdsiChars Then
                CurrentList.Add(Node.RawDistinguishedName)
            Else
                CurrentList.Add(Node.DistinguishedName)
            End If
        End If
        If Node.Children IsNot Nothing Then
            For Each ChildNode In Node.Children
                GetCheckedRecursive(ChildNode, CurrentList)
            Next
        End If
    End Sub

    ''' <summary>
    ''' In multiple mode a double-click toggles the node's check box. In single mode it accepts the
    ''' highlighted node at once, without the distinguished-name check that OK applies.
    ''' </summary>
    Private Sub AdTree_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        If Me.AdTree.SelectedItem IsNot Nothing Then
            If Me.AllowMultipleSelection Then
                DirectCast(Me.AdTree.SelectedItem, AdTreeNode).IsChecked = _
                    Not DirectCast(Me.AdTree.SelectedItem, AdTreeNode).IsChecked 'Toggle the checked property of the selected node.
            Else
                SingleContainerSelected()
            End If
        End If
    End Sub

    Private Sub SelectChildrenMenuItem_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub DeselectChildrenMenuItem_Click(sender As Object, e As RoutedEventArgs)

    End Sub
End Class
