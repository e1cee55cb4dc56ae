' Stand-in for RibbonTabItem, RibbonGroup, ButtonTool and CheckBoxTool of the commercial ribbon
' library InfragisticsWPF4.Ribbon.v12.2, which cannot be had. Plain WPF controls: a tab of groups,
' a group box of tools, and a button and a check box (a button that stays pressed while checked)
' that show their caption under their image.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup

''' <summary>
''' A ribbon tab; its groups (the XAML content) stand side by side, scrolled sideways when they are
''' wider than the window.
''' </summary>
<ContentProperty("RibbonGroups")>
Public Class RibbonTabItem
    Inherits TabItem

    Private ReadOnly _GroupsPanel As New StackPanel With {.Orientation = Orientation.Horizontal}

    Public Sub New()
        Content = New ScrollViewer With {.Content = _GroupsPanel, .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, .VerticalScrollBarVisibility = ScrollBarVisibility.Disabled}
    End Sub

    Public Property KeyTip As String

    Public ReadOnly Property RibbonGroups As UIElementCollection
        Get
            Return _GroupsPanel.Children
        End Get
    End Property

End Class

''' <summary>
''' A captioned group of tools (the XAML content) side by side.
''' </summary>
<ContentProperty("Items")>
Public Class RibbonGroup
    Inherits GroupBox

    Private ReadOnly _ToolsPanel As New StackPanel With {.Orientation = Orientation.Horizontal}

    Public Sub New()
        Content = _ToolsPanel
    End Sub

    Public Property Groups As String

    Public Property Caption As String
        Get
            Return CStr(Header)
        End Get
        Set(value As String)
            Header = value
        End Set
    End Property

    Public ReadOnly Property Items As UIElementCollection
        Get
            Return _ToolsPanel.Children
        End Get
    End Property

End Class

''' <summary>
''' A ribbon button: its large image (else its small one) above its caption. It is pressed, never
''' toggled; only CheckBoxTool keeps a checked state.
''' </summary>
Public Class ButtonTool
    Inherits ToggleButton

    Private _Caption As String
    Private _SmallImage As ImageSource
    Private _LargeImage As ImageSource

    Public Property KeyTip As String
    Public Property Groups As String

    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            _Caption = value
            ShowFace()
        End Set
    End Property

    Public Property SmallImage As ImageSource
        Get
            Return _SmallImage
        End Get
        Set(value As ImageSource)
            _SmallImage = value
            ShowFace()
        End Set
    End Property

    Public Property LargeImage As ImageSource
        Get
            Return _LargeImage
        End Get
        Set(value As ImageSource)
            _LargeImage = value
            ShowFace()
        End Set
    End Property

    Private Sub ShowFace()
        Dim face As New StackPanel
        Dim picture As ImageSource = If(_LargeImage, _SmallImage)
        If picture IsNot Nothing Then face.Children.Add(New Image With {.Source = picture, .MaxHeight = 32})
        face.Children.Add(New TextBlock With {.Text = _Caption, .HorizontalAlignment = HorizontalAlignment.Center})
        Content = face
    End Sub

    Protected Overrides Sub OnToggle()
    End Sub

End Class

''' <summary>
''' A ribbon check box, shown as a button that stays pressed while checked: a click switches
''' IsChecked and raises Checked or Unchecked.
''' </summary>
Public Class CheckBoxTool
    Inherits ButtonTool

    Protected Overrides Sub OnToggle()
        IsChecked = Not IsChecked.GetValueOrDefault
    End Sub

End Class
