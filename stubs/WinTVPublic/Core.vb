' Stand-in for the Hauppauge WinTV SDK, namespace TVServices.Core: one board that is present, and
' channels kept in a small file under the user's AppData. Replace it with the real SDK on a machine
' with the card.
Imports System.IO

Namespace TVServices.Core

    Public Class Board
        Public ReadOnly Property FriendlyName As String = "WinTV (stand-in, geen tuner)"
        Public ReadOnly Property Present As Boolean = True
        Public ReadOnly Property SupportsDVBT As Boolean = True
        Public ReadOnly Property SupportsDVBC As Boolean = True
        Public ReadOnly Property SupportsDVBS As Boolean = True
        Public ReadOnly Property SupportsATSC As Boolean = True
        Public ReadOnly Property SupportsQAM As Boolean = True
        Public ReadOnly Property SupportsAnalogTuner As Boolean = True
    End Class

    Public Class BoardSourceDVBS
        Public Enum DiseqcType
            None
            Simple_A_B
            Diseqc10
        End Enum
    End Class

    Public Class Channel
        Private Shared ReadOnly s_strStoreFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "WinTVPublic", "Kanalen.txt")

        Public Property PreferredNumber As Integer
        Public Property PreferredName As String
        Public Property Description As String

        ''' <summary>
        ''' Stores the channel as the next number after the last stored one: one line a channel,
        ''' number, name and description separated by tabs.
        ''' </summary>
        Public Sub Save(board As Board)
            Dim channels As List(Of Channel) = LoadAll()
            PreferredNumber = If(channels.Count = 0, 1, channels(channels.Count - 1).PreferredNumber + 1)
            Directory.CreateDirectory(Path.GetDirectoryName(s_strStoreFile))
            File.AppendAllText(s_strStoreFile, PreferredNumber & vbTab & PreferredName & vbTab & Description & Environment.NewLine)
        End Sub

        Friend Shared Function LoadAll() As List(Of Channel)
            Dim channels As New List(Of Channel)
            If File.Exists(s_strStoreFile) Then
                For Each line As String In File.ReadAllLines(s_strStoreFile)
                    Dim parts() As String = line.Split(ControlChars.Tab)
                    If parts.Length = 3 Then
                        channels.Add(New Channel With {.PreferredNumber = CInt(parts(0)), .PreferredName = parts(1), .Description = parts(2)})
                    End If
                Next
            End If
            Return channels
        End Function
    End Class

End Namespace
