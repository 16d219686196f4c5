Imports Microsoft.VisualBasic.ApplicationServices

''' <summary>
''' De start van de beeldcentrale: opent MainWindow.xaml en geeft MainWindow via My.Application de
''' opstartregel, het splashscherm en de versie.
''' </summary>
Class Application

    Private m_splashScreen As SplashScreen = Nothing

    ''' <summary>
    ''' De argumenten van de opstartregel als een tekst, zoals MeldaVik ze meegeeft, bijvoorbeeld
    ''' "[MeldaVik] (1) 42".
    ''' </summary>
    Friend ReadOnly Property MijnCommand As String
        Get
            Return Command()
        End Get
    End Property

    Friend ReadOnly Property Info As AssemblyInfo
        Get
            Return New AssemblyInfo(GetType(Application).Assembly)
        End Get
    End Property

    Friend Sub ShowSplash()
        m_splashScreen = New SplashScreen("Images/splash.png")
        m_splashScreen.Show(False)
    End Sub

    ''' <summary>
    ''' MainWindow_Loaded roept dit twee keer aan; de tweede keer is er geen splashscherm meer.
    ''' </summary>
    Friend Sub CloseSplash()
        If m_splashScreen IsNot Nothing Then
            m_splashScreen.Close(TimeSpan.Zero)
            m_splashScreen = Nothing
        End If
    End Sub

End Class
