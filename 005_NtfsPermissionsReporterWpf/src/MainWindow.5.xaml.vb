Imports Prinovan.Windows.Controls
Imports Prinovan.WindowsApi.ExtensionMethods
Imports Infragistics.Windows.Controls

Partial Public Class MainWindow
    Inherits Infragistics.Windows.Ribbon.XamRibbonWindow

    Private _contentLoaded As Boolean

End Class
