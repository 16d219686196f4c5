Namespace My

    ''' <summary>
    ''' My.Application is de draaiende beeldcentrale; My.Windows houdt van elk venster van het project
    ''' een gedeelde instantie bij (m_WindowAbout / WindowAbout, m_windowSettings / windowSettings).
    ''' </summary>
    <HideModuleName()>
    Friend Module MyWpf
        Private ReadOnly m_windows As New MyWindows()

        Friend ReadOnly Property Application As Global.QuadaLor.Application
            Get
                ' Throws InvalidCastException if the running application is another type, and
                ' gives Nothing before any Application exists.
                Return CType(Global.System.Windows.Application.Current, Global.QuadaLor.Application)
            End Get
        End Property

        Friend ReadOnly Property Windows As MyWindows
            Get
                Return m_windows
            End Get
        End Property
    End Module

    ''' <summary>
    ''' Makes the compiler add one property per Window type; its getter calls Create__Instance__
    ''' with the stored field, and setting it to Nothing calls Dispose__Instance__.
    ''' </summary>
    <MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "")>
    Friend NotInheritable Class MyWindows

        Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(instance As T) As T
            If instance Is Nothing Then Return New T()
            Return instance
        End Function

        ''' <summary>
        ''' Only clears the stored reference without closing the window, so the next read creates a
        ''' new one.
        ''' </summary>
        Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
            instance = Nothing
        End Sub

    End Class

End Namespace
