' Declares private nested types for the main window: a two-argument delegate and enums listing tab
' and ribbon names.
Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

#Region " Variables and Constants "
    ''' <summary>
    ''' Signature matches DependencyObject.SetValue(DependencyProperty, Object), so that method can
    ''' be bound to this delegate.
    ''' </summary>
    Private Delegate Sub UpdateProgressBarDelegate(ByVal dp As DependencyProperty, ByVal value As Object)

#End Region

#Region " Enums "
    Private Enum TabNames
        TabName_Photo
        TabName_TV
        TabName_Replay
    End Enum
    Private Enum RibbonNames
        RibbonName_Start
    End Enum

#End Region

End Class
