Imports System.Windows.Threading

Imports DataModel
Imports System.Net.Mail

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "VB generated"
#End Region

End Class
