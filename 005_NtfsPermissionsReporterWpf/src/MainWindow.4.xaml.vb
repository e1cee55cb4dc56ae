Imports System.Windows.Controls
Imports System.Windows.Threading
Imports C1.WPF.Excel
Imports Prinovan.WindowsApi
Imports Infragistics.Windows.Ribbon
Imports NtfsStandardLibrary

Partial Public Class MainWindow
    Inherits XamRibbonWindow

End Class
