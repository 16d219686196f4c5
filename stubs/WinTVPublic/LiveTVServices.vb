' Stand-in for the Hauppauge WinTV SDK, live TV: instead of a tuner picture it shows the channel's
' name in the window of the handle it is given. Replace it with the real SDK on a machine with the
' card.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports TVServices.Core

Namespace WinTVPublic

    Public Interface IProcAmpControl
        Function GetAvailableControls() As String()
        Function GetControlValue(name As String) As Integer
        Sub SetControlValue(name As String, value As Integer)
        Sub SetControlDefaultValue(name As String)
    End Interface

    Public Class LiveTVServices
        Private ReadOnly m_handle As IntPtr
        Private ReadOnly m_procAmp As New ProcAmpControl()
        Private m_channel As Channel
        Private m_picture As Bitmap = Nothing
        Private m_recording As FileStream = Nothing
        Private m_bPlaying As Boolean = True
        Private m_bStopped As Boolean = False
        Private m_bMute As Boolean = False
        Private m_iVolume As Integer = 100

        Friend Sub New(handle As IntPtr, channel As Channel)
            m_handle = handle
            m_channel = channel
            ShowPicture()
        End Sub

        Public Function SwitchToChannel(channel As Channel) As Boolean
            m_channel = channel
            m_bPlaying = True
            ShowPicture()
            Return True
        End Function

        Public Sub Play()
            m_bPlaying = True
            ShowPicture()
        End Sub

        Public Sub Pause()
            m_bPlaying = False
        End Sub

        Public Sub [Stop]()
            StopRecording()
            m_bPlaying = False
            m_bStopped = True
        End Sub

        Public Function Tick() As Boolean
            Return Not m_bStopped
        End Function

        Public Function HasSignal() As Boolean
            Return m_bPlaying
        End Function

        Public Sub SetMute(bMute As Boolean)
            m_bMute = bMute
        End Sub

        Public Sub SetVolume(iVolume As Integer)
            m_iVolume = iVolume
        End Sub

        Public Sub WindowResized()
            If m_bPlaying Then ShowPicture()
        End Sub

        Public Sub CaptureScreenshot(path As String)
            m_picture.Save(path, Imaging.ImageFormat.Bmp)
        End Sub

        Public Function StartRecording(path As String) As Boolean
            m_recording = New FileStream(path, FileMode.Create)
            Return True
        End Function

        Public Sub StopRecording()
            If m_recording IsNot Nothing Then
                m_recording.Dispose()
                m_recording = Nothing
            End If
        End Sub

        Public Function GetMetaData() As String
            Return "Kanaal: " & m_channel.PreferredNumber & " - " & m_channel.PreferredName & Environment.NewLine &
                   "Beeld: " & m_picture.Width & " x " & m_picture.Height & Environment.NewLine &
                   "Geluid: " & If(m_bMute, "uit", "aan") & ", volume " & m_iVolume
        End Function

        Public Function GetProcAmp() As IProcAmpControl
            Return m_procAmp
        End Function

        ''' <summary>
        ''' Draws the channel's name on black at the size of the window behind the handle, and puts
        ''' it in that window when it is a PictureBox.
        ''' </summary>
        Private Sub ShowPicture()
            Dim target As Control = Control.FromHandle(m_handle)
            Dim size As New Size(720, 576)
            If target IsNot Nothing AndAlso target.ClientSize.Width > 0 AndAlso target.ClientSize.Height > 0 Then
                size = target.ClientSize
            End If

            Dim picture As New Bitmap(size.Width, size.Height)
            Using graphics As Graphics = Graphics.FromImage(picture)
                graphics.Clear(Color.Black)
                Using font As New Font(FontFamily.GenericSansSerif, 24), format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    graphics.DrawString(m_channel.PreferredName, font, Brushes.White, New RectangleF(0, 0, size.Width, size.Height), format)
                End Using
            End Using
            m_picture = picture

            Dim box As PictureBox = TryCast(target, PictureBox)
            If box IsNot Nothing Then box.Image = picture
        End Sub
    End Class

    Friend Class ProcAmpControl
        Implements IProcAmpControl

        Private Const DefaultValue As Integer = 128
        Private ReadOnly m_values As New Dictionary(Of String, Integer) From {
            {"Helderheid", DefaultValue}, {"Contrast", DefaultValue}, {"Verzadiging", DefaultValue}, {"Tint", DefaultValue}, {"Scherpte", DefaultValue}}

        Public Function GetAvailableControls() As String() Implements IProcAmpControl.GetAvailableControls
            Return m_values.Keys.ToArray()
        End Function

        Public Function GetControlValue(name As String) As Integer Implements IProcAmpControl.GetControlValue
            Return m_values(name)
        End Function

        Public Sub SetControlValue(name As String, value As Integer) Implements IProcAmpControl.SetControlValue
            m_values(name) = value
        End Sub

        Public Sub SetControlDefaultValue(name As String) Implements IProcAmpControl.SetControlDefaultValue
            m_values(name) = DefaultValue
        End Sub
    End Class

End Namespace
