' Stand-in for XamRibbonWindow of the commercial ribbon library InfragisticsWPF4.Ribbon.v12.2,
' which cannot be had. It is a plain WPF Window.

''' <summary>
''' The window that holds a XamRibbon.
''' </summary>
Public Class XamRibbonWindow
    Inherits Window

End Class
