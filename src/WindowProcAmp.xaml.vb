' A dialog that lets the user adjust up to five processing-amplifier settings exposed by an
' IProcAmpControl. On load it reads the device's control names, records each starting value, and
' binds the first five names to matching label and slider rows. Each slider handler writes its
' integer value back to the device at once, so changes take effect live. OK keeps the current
' values, Cancel writes the recorded originals back, and Default resets the controls and reloads
' the sliders. Cancel and Default rely on the controls array and originalValues that Load fills
' in.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Imports WinTVPublic


''' <summary>
''' Interaction logic for windowProcAmp
''' </summary>
Partial Public Class windowProcAmp

    ''' <summary>
    ''' Row lists: position i pairs label i with slider i, since Load adds both in the same order.
    ''' </summary>
    Private textBlocks As New List(Of TextBlock)
    Private sliders As New List(Of Slider)
    Private procAmp As IProcAmpControl
    ''' <summary>
    ''' Starting value per control name, captured before any slider moves, so Cancel can restore it.
    ''' </summary>
    Private originalValues As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Device control names, Nothing until Load runs; row i shows the name at position i of this
    ''' array.
    ''' </summary>
    Private controls As String() = Nothing

    Public Sub New(procAmp As IProcAmpControl)
        Try

            Me.procAmp = procAmp
            InitializeComponent()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub windowProcAmp_Load(sender As Object, e As EventArgs) Handles Me.Loaded

        Try

            controls = procAmp.GetAvailableControls()

            For Each control In controls
                ' Originals are read before any slider is bound, so they hold the device state
                ' from before the dialog changed anything.
                originalValues(control) = procAmp.GetControlValue(control)
            Next

            textBlocks.Add(labelControl1)
            textBlocks.Add(labelControl2)
            textBlocks.Add(labelControl3)
            textBlocks.Add(labelControl4)
            textBlocks.Add(labelControl5)

            sliders.Add(trackBarControl1)
            sliders.Add(trackBarControl2)
            sliders.Add(trackBarControl3)
            sliders.Add(trackBarControl4)
            sliders.Add(trackBarControl5)

            lblStatusBarAccesstext.Content = "Gereed"

            ' All five rows start hidden, so with three controls, for example, rows four and five
            ' stay hidden after the loop below.
            For index As Integer = 0 To 4
                textBlocks(index).Visibility = Visibility.Hidden
                sliders(index).Visibility = Visibility.Hidden
            Next

            Dim rowIndex As Integer = 0

            For Each control In controls

                textBlocks(rowIndex).Text = control
                textBlocks(rowIndex).Visibility = Visibility.Visible
                sliders(rowIndex).Value = procAmp.GetControlValue(control)
                sliders(rowIndex).Visibility = Visibility.Visible
                ' The Tag carries the control name, which the slider's ValueChanged handler passes
                ' to SetControlValue.
                sliders(rowIndex).Tag = control

                rowIndex += 1

                ' Only five rows exist, so a sixth or later control gets no slider, though its
                ' original is still recorded and restored on Cancel.
                If rowIndex = 5 Then
                    Exit For
                End If

            Next

        Catch ex As Exception
            Beep()
        End Try

    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs)
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs)

        Try

            ' Restores every recorded control, including any beyond the fifth that had no slider.
            For Each control In controls
                procAmp.SetControlValue(control, originalValues(control))
            Next

        Catch ex As Exception
        End Try

        Me.DialogResult = False
        Me.Close()

    End Sub

    Private Sub TrackBarControl1_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

        Try
            ' CInt rounds the slider's double to the nearest integer, with halves going to even,
            ' so 12.5 becomes 12.
            procAmp.SetControlValue(CStr(trackBarControl1.Tag), CInt(trackBarControl1.Value))
        Catch ex As Exception
        End Try

    End Sub

    Private Sub TrackBarControl2_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

        Try
            procAmp.SetControlValue(CStr(trackBarControl2.Tag), CInt(trackBarControl2.Value))
        Catch ex As Exception
        End Try

    End Sub

    Private Sub TrackBarControl3_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

        Try
            procAmp.SetControlValue(CStr(trackBarControl3.Tag), CInt(trackBarControl3.Value))
        Catch ex As Exception
        End Try

    End Sub

    Private Sub TrackBarControl4_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

        Try
            procAmp.SetControlValue(CStr(trackBarControl4.Tag), CInt(trackBarControl4.Value))
        Catch ex As Exception
        End Try

    End Sub

    Private Sub TrackBarControl5_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

        Try
            procAmp.SetControlValue(CStr(trackBarControl5.Tag), CInt(trackBarControl5.Value))
        Catch ex As Exception
            Beep()
        End Try

    End Sub

    Private Sub ButtonDefault_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim rowIndex As Integer = 0

            For Each control In controls
                procAmp.SetControlDefaultValue(control)
                ' Reads the value back from the device so the slider shows the default actually
                ' applied.
                sliders(rowIndex).Value = procAmp.GetControlValue(control)

                rowIndex += 1

                ' As in Load, controls beyond the fifth are not reset here.
                If rowIndex = 5 Then
                    Exit For
                End If
            Next

            ' The handlers ignore their arguments, so calling them directly pushes each slider's
            ' current value to the device.
            TrackBarControl1_ValueChanged(Nothing, Nothing)
            TrackBarControl2_ValueChanged(Nothing, Nothing)
            TrackBarControl3_ValueChanged(Nothing, Nothing)
            TrackBarControl4_ValueChanged(Nothing, Nothing)
            TrackBarControl5_ValueChanged(Nothing, Nothing)

        Catch ex As Exception
        End Try

    End Sub

End Class
