Partial Public Class MainWindow
    Inherits Infragistics.Windows.Ribbon.XamRibbonWindow


#Region " Window Object Declarations "
#End Region

End Class
