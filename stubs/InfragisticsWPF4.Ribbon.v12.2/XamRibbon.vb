' Stand-in for XamRibbon, ApplicationMenu, ToolBar and ToolBarTool of the commercial ribbon
' library InfragisticsWPF4.Ribbon.v12.2, which cannot be had. Plain WPF controls: the application
' menu is a "File" button that drops down its items, and the tabs are a TabControl beside it.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Markup

''' <summary>
''' The ribbon: its application menu, then its tabs (the XAML content).
''' </summary>
<ContentProperty("Tabs")>
Public Class XamRibbon
    Inherits Border

    Private ReadOnly _Panel As New DockPanel
    Private ReadOnly _TabControl As New TabControl
    Private _ApplicationMenu As ApplicationMenu

    Public Sub New()
        _Panel.Children.Add(_TabControl)
        Child = _Panel
    End Sub

    Public Property KeyTip As String
    Public Property TitleBrush As Brush

    Public ReadOnly Property Tabs As ItemCollection
        Get
            Return _TabControl.Items
        End Get
    End Property

    Public Property ApplicationMenu As ApplicationMenu
        Get
            Return _ApplicationMenu
        End Get
        Set(value As ApplicationMenu)
            If _ApplicationMenu IsNot Nothing Then _Panel.Children.Remove(_ApplicationMenu)
            _ApplicationMenu = value
            If value IsNot Nothing Then
                DockPanel.SetDock(value, Dock.Left)
                value.VerticalAlignment = VerticalAlignment.Top
                _Panel.Children.Insert(0, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only: the footer toolbar holds Options and Exit, which the stand-in always shows.
    ''' </summary>
    Public Property ApplicationMenuFooterToolbarVisibility As Visibility

End Class

''' <summary>
''' A "File" button that drops down its menu items and, below them, its footer toolbar. A click on
''' any button in the drop-down closes it.
''' </summary>
Public Class ApplicationMenu
    Inherits ToggleButton

    Private ReadOnly _Popup As New Popup With {.StaysOpen = False}
    Private ReadOnly _ItemsPanel As New StackPanel
    Private ReadOnly FooterToolbarHost As New ContentControl

    Public Sub New()
        Content = "File"
        Dim menuPanel As New StackPanel
        menuPanel.Children.Add(_ItemsPanel)
        menuPanel.Children.Add(FooterToolbarHost)
        Dim menuBorder As New Border With {.Child = menuPanel, .Background = Brushes.White,
                                           .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1)}
        menuBorder.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(Sub() IsChecked = False))
        _Popup.Child = menuBorder
        _Popup.PlacementTarget = Me
        _Popup.SetBinding(Popup.IsOpenProperty, New Binding("IsChecked") With {.Source = Me, .Mode = BindingMode.TwoWay})
    End Sub

    Public Property IsTitleVisible As Boolean
    Public Property QuickAccessToolbarItemContainerStyle As Style

    Public ReadOnly Property MenuItems As UIElementCollection
        Get
            Return _ItemsPanel.Children
        End Get
    End Property

    Public Property MenuFooterToolbar As Object
        Get
            Return FooterToolbarHost.Content
        End Get
        Set(value As Object)
            FooterToolbarHost.Content = value
        End Set
    End Property

    Public Property MenuWidth As Double
        Get
            Return _ItemsPanel.MinWidth
        End Get
        Set(value As Double)
            _ItemsPanel.MinWidth = value
        End Set
    End Property

    Public Property ToolbarHorizontalAlignment As HorizontalAlignment
        Get
            Return FooterToolbarHost.HorizontalAlignment
        End Get
        Set(value As HorizontalAlignment)
            FooterToolbarHost.HorizontalAlignment = value
        End Set
    End Property

    Public Property ToolbarVerticalAlignment As VerticalAlignment
        Get
            Return FooterToolbarHost.VerticalAlignment
        End Get
        Set(value As VerticalAlignment)
            FooterToolbarHost.VerticalAlignment = value
        End Set
    End Property

End Class

''' <summary>
''' A toolbar of ribbon tools, such as the application menu's footer.
''' </summary>
Public Class ToolBar
    Inherits System.Windows.Controls.ToolBar

End Class

''' <summary>
''' A tool shown on a toolbar; the XAML only names it as the target of a style.
''' </summary>
Public Class ToolBarTool
    Inherits ContentControl

End Class
