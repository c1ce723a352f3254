Imports EvdaTo
''' <summary>
''' The main window: connects to the shop database, takes the calls the caller-ID device reports (the lines appended
''' to calls.txt beside the program, in its stand-in) and shows a popup for each; the owner of the popups' dialogs.
''' </summary>
Public Class MainFormNew
    Private WithEvents Device As CallerIdDevice.Device

    Private Sub MainFormNew_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' the connection dialog opens here, not on the first call; cancelled, there is nothing to look calls up in
        If ShopManagement.Instance Is Nothing Then
            Close()
            Return
        End If
        Device = New CallerIdDevice.Device(Utilities.AppPath & "calls.txt")
        Device.Start()
        StatusLabel.Text = "Waiting for calls (" & Device.FilePath & ")"
    End Sub

    ' the device reports from its own thread
    Private Sub Device_CallReceived(Number As String, Name As String, Line As Integer) Handles Device.CallReceived
        BeginInvoke(Sub() ShowCall(Number, Name, Line))
    End Sub

    Friend Sub ShowCall(Number As String, Name As String, Line As Integer)
        Dim Popup As New CallPopupForm(New CallRecord(Number, Name, Line))
        Popup.Show()
        StatusLabel.Text = "Last call " & Date.Now.ToString("t") & ": " & Popup.HeaderLabel.Text & " on line " & Line
    End Sub

    Private Sub MainFormNew_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If Device IsNot Nothing Then Device.Stop()
    End Sub
End Class
