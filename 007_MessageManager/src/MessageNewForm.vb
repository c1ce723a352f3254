Imports EvdaTo

''' <summary>
''' A new message with nobody chosen yet: picks the recipient (a number, a customer, a work order
''' or an upcoming appointment) and hands over to the matching ComposeMessage entry.
''' </summary>
Public Class MessageNewForm

    Private Sub PhoneButton_Click(sender As Object, e As EventArgs) Handles PhoneButton.Click
        Close()
        MessageManagerHelper.ComposeMessageFromPhone(PhoneTextBox.Text)
    End Sub

    Private Sub CustomerButton_Click(sender As Object, e As EventArgs) Handles CustomerButton.Click
        Dim Customer As CustomerItem = Dialogs.ShowCustomerSearchDialog()
        If Customer Is Nothing Then Exit Sub
        Close()
        MessageManagerHelper.ComposeMessageFromCustomerVehicle(Customer, Nothing)
    End Sub

    Private Sub WorkOrderButton_Click(sender As Object, e As EventArgs) Handles WorkOrderButton.Click
        Close()
        MessageManagerHelper.ComposeMessageFromWorkInProgressSelection()
    End Sub

    ''' <summary>
    ''' Offers the appointments from today to iDaysAdvance days ahead.
    ''' </summary>
    Private Sub AppointmentButton_Click(sender As Object, e As EventArgs) Handles AppointmentButton.Click
        Dim LastDay As Date = Date.Today.AddDays(CInt(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.iDaysAdvance")))
        Dim Appointments = ShopManagement.Instance.GetAppointments(Date.Today, LastDay)
        If Appointments Is Nothing Then Exit Sub
        Dim Entries As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To Appointments.Count - 1
            Entries.Add(New KeyValuePair(Of String, String)(i.ToString, String.Format("{0:g} {1} {2}", Appointments(i).AppointmentDate, Appointments(i).Customer, Appointments(i).Note)))
        Next
        Dim Picked = Dialogs.ShowListSelectDialog("Appointments", Entries)
        If String.IsNullOrEmpty(Picked.Key) Then Exit Sub
        Close()
        MessageManagerHelper.ComposeMessageFromAppointment(Appointments(CInt(Picked.Key)))
    End Sub
End Class
