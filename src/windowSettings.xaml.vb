' Builds the window's markup-defined controls when it is constructed.
Imports System.Windows.Forms.Integration.WindowsFormsHost

Partial Public Class windowSettings
    Inherits System.Windows.Window

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
