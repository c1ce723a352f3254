' Shared helpers for the message module. They open compose forms, send outbound texts through
' HttpHelper.ExecuteRalroVexApi with retries, poll for inbound texts and auto-reply, and once a
' day send appointment reminders and queued review requests. Outgoing text is built by
' ReplaceWildCards from templates, and IsOptedOut and IsAfterHours gate who is messaged and when.
' Coordination state lives in shop settings read through ShopManagement.Instance.Settings, such as
' last guid, last cloud check and last auto-text day, and in per-machine My.Settings. With Option
' Strict Off, setting strings are freely compared with and converted to dates, numbers and
' booleans.
Option Strict Off

Imports System.Windows.Forms
Imports EvdaTo
Imports Newtonsoft.Json.Linq

Public Class MessageManagerHelper
    ''' <summary>
    ''' Shared style manager whose ManagerStyle is switched by SetTheme(Integer).
    ''' </summary>
    Public Shared Theme As New DevComponents.DotNetBar.StyleManager
    Public Shared PopupCount As Integer = -1
    ''' <summary>
    ''' Chat windows opened by ShowChatWindow, kept so a second request for the same user reuses its
    ''' form; disposed entries are pruned lazily during that lookup.
    ''' </summary>
    Public Shared TeamChatFormList As New List(Of TeamChatForm)

    ''' <summary>
    ''' Does nothing when WorkOrder is Nothing, so callers can pass a dialog or screen result
    ''' straight through; otherwise a customer is required before the modal detail form opens.
    ''' </summary>
    Public Shared Sub ComposeMessageFromWorkOrder(WorkOrder As WorkOrderItem)
        If WorkOrder Is Nothing = False Then
            If Not WorkOrder.Customer Is Nothing Then
                Dim mdf As New MessageDetailForm(WorkOrder.Customer, WorkOrder.Vehicle, Nothing, WorkOrder)
                mdf.ShowDialog()
            Else
                Dialogs.ShowMessageBox("No customer was selected")
            End If
        End If
    End Sub
    Public Shared Sub ComposeMessageFromWorkInProgressSelection()
        ' Whatever the orders dialog returns is passed on, and a Nothing result ends silently in
        ' ComposeMessageFromWorkOrder.
        ComposeMessageFromWorkOrder(Dialogs.ShowOrdersDialog())
    End Sub
    Public Shared Sub ComposeMessageFromWorkOrderOnScreen()
        ComposeMessageFromWorkOrder(ShopManagement.Instance.GetWorkOrderFromScreen())
    End Sub

    Public Shared Sub ComposeMessageFromPhone(PhoneNumber As String)
        ' Shown modelessly, so this returns as soon as the form appears.
        Dim mdf As New MessageDetailForm(PhoneNumber)
        mdf.Show()
    End Sub
    ''' <summary>
    ''' Returns the modeless form so the caller can keep working with it after it is shown.
    ''' </summary>
    Public Shared Function ComposeMessageFromCustomerVehicle(Customer As CustomerItem,
                                                             Vehicle As VehicleItem) As MessageDetailForm
        Dim mdf As New MessageDetailForm(Customer, Vehicle)
        mdf.Show()
        Return mdf
    End Function
    Public Shared Sub ComposeMessageFromAppointment(Appointment As AppointmentItem)
        ' Appointment must not be Nothing, since its Customer and Vehicle are read before the form
        ' is built.
        Dim mdf As New MessageDetailForm(Appointment.Customer, Appointment.Vehicle, Appointment)
        mdf.Show()
    End Sub
    Public Shared Sub ComposeMessageNew()
        Dim ndf As New MessageNewForm
        ndf.ShowDialog()
    End Sub
    ''' <summary>
    ''' Returns False by default on every early exit: recipient not ten digits after stripping,
    ''' blank message text, or no message manager number. It returns True only once the API reports
    ''' success, and only then is the outbound record stored.
    ''' </summary>
    Public Shared Function SendTextMessage(RecipientPhone As String, MessageText As String, Customer As CustomerItem) As Boolean

        ' Formatting is stripped first, so "(555) 123-4567" becomes the ten digits "5551234567"
        ' and passes, while "+1 555 123 4567" keeps eleven digits and is rejected.
        RecipientPhone = Utilities.RemoveNonNumeric(RecipientPhone)
        If RecipientPhone.Length <> 10 Then
            'Shouldn't be possible
            Exit Function
        End If
        If Not IsNumeric(RecipientPhone) Then
            Exit Function
        End If
        If MessageText.Trim.Length = 0 Then Exit Function
        With ShopManagement.Instance
            ' The shop's own sending number; it goes into every request as "smsnumber".
            Dim phoneNumber = .GetMessageManagerNumber

            If phoneNumber = String.Empty Then
                'We can't send the data to the cloud at this point
                Exit Function
            End If

            ' Built up front but only written by InsertTextMessageTransaction after a successful
            ' send.
            Dim ti As New TextMessageItem
            ti.Direction = TextMessageItem.MessageDirection.Outbound
            ti.Phone = RecipientPhone
            ti.TimeSent = DateTime.Now
            ti.Message = MessageText
            If Customer Is Nothing = False Then
                ti.Customer = Customer
                ti.ContactName = Customer.ToString
            End If
            .GetShop()

            ' The list holds only the message text, so the outer loop runs once per call.
            Dim listMessages As New List(Of String)
            listMessages.Add(ti.Message)

            For Each message In listMessages
                Dim success = 0
                Dim errorAttempts = 0
                ' Tries up to 11 times and stops at the first call that returns 1. An exception
                ' counts as a failed attempt. A message is stored only after a successful send.
                ' After 11 failures nothing is stored and False is returned.
                Do
                    errorAttempts += 1
                    Try
                        ' Parameters, including the key read from settings, are rebuilt on every
                        ' attempt.
                        Dim listParams As New List(Of KeyValuePair(Of String, String))
                        listParams.Add(New KeyValuePair(Of String, String)("smsnumber", phoneNumber))
                        listParams.Add(New KeyValuePair(Of String, String)("key", .Settings.Setting("BOT.MessageManager.sKey")))
                        listParams.Add(New KeyValuePair(Of String, String)("to", ti.Phone))
                        listParams.Add(New KeyValuePair(Of String, String)("message", message))

                        ' The API result is converted implicitly to Integer; a value that cannot
                        ' be converted raises inside the Try and counts as one failed attempt.
                        success = HttpHelper.ExecuteRalroVexApi("sendtextmessage", listParams, "", "")
                    Catch ex As Exception
                        success = 0
                    End Try

                    If success = 1 Then
                        SendTextMessage = True
                        ShopManagement.Instance.InsertTextMessageTransaction(ti)
                    End If
                Loop While Not (success = 1 Or errorAttempts > 10)
                errorAttempts = 0
            Next

        End With


    End Function
    ''' <summary>
    ''' Only the first real argument is checked, and by substring, so "startup", "/startup" and
    ''' "-startup" all count; index 0 is the executable path.
    ''' </summary>
    Public Shared Function IsLoadedOnStartup() As Boolean
        Dim startup As Boolean = False
        If Environment.GetCommandLineArgs.Length > 1 Then
            If Environment.GetCommandLineArgs()(1).Contains("startup") Then
                startup = True
            End If
        End If
        ' Side effect: a pending JaltaLio_new.exe replaces JaltaLio.exe. Errors are
        ' swallowed, so a locked file leaves the new copy in place for the next start.
        If IO.File.Exists(Utilities.AppPath & "JaltaLio_new.exe") Then
            Try
                IO.File.Copy(Utilities.AppPath & "JaltaLio_new.exe", Utilities.AppPath & "JaltaLio.exe", True)
                IO.File.Delete(Utilities.AppPath & "JaltaLio_new.exe")
            Catch
            End Try
        End If
        Return startup
    End Function
    ''' <summary>
    ''' Runs once at launch. It hides the main form behind a running progress bar, performs the
    ''' pending executable swap through IsLoadedOnStartup, checks activation, clamps settings, seeds
    ''' the throttle date used by GetNewMessages, and shows the sending number in the main form
    ''' label.
    ''' </summary>
    Public Shared Sub MessagingSetup()

        MainForm.Visible = False
        MainForm.LoadingProgressBar.IsRunning = True

        Dim loadedOnStartup As Boolean = MessageManagerHelper.IsLoadedOnStartup()

        Dim SettingsManager = ShopManagement.Instance.Settings


        ' The settings dialog is modal, but setup continues afterwards even if the number is still
        ' empty.
        If ShopManagement.Instance.GetMessageManagerNumber = String.Empty Then
            'Activation key broke down
            Dialogs.ShowMessageBox("There was a problem with activation key")
            MessageManagerHelper.ShowSettingsForm(SettingsForm.SettingsGroup.General)
        End If

        Try
            ' A stored value of 250 is lowered to 100 and saved, while 80 is left alone; a
            ' non-numeric value makes CInt throw, which is ignored.
            If CInt(SettingsManager.Setting("BOT.MessageManager.iMaxMsg")) > 100 Then
                SettingsManager.Setting("BOT.MessageManager.iMaxMsg") = 100
                SettingsManager.Save("BOT.MessageManager.iMaxMsg")
            End If
        Catch ex As Exception

        End Try

        ' Stored as text through implicit conversion; GetNewMessages later parses it back with
        ' Convert.ToDateTime in its throttle check.
        If My.Settings.sLastDate = String.Empty Then
            My.Settings.sLastDate = Date.Now
            My.Settings.Save()
        End If

        If loadedOnStartup Then
            MainForm.WindowState = System.Windows.Forms.FormWindowState.Minimized
        End If

        MainForm.PhoneNumberLabelItem.Text = New PhoneNumberItem(ShopManagement.Instance.GetMessageManagerNumber).ToString

    End Sub
    ''' <summary>
    ''' Walks the stored messages for this phone, in both directions, keeping the latest TimeSent
    ''' seen. Only a message newer than all earlier-visited ones can change the result, and every
    ''' message, keyword or not, advances that time. Example: visiting START at 10:00 and then STOP
    ''' at 9:00 skips the STOP and returns False. No messages means False, and with equal timestamps
    ''' only the first one visited is considered.
    ''' </summary>
    Public Shared Function IsOptedOut(PhoneNumber As PhoneNumberItem) As Boolean
        Dim optedOut = False
        Dim list = ShopManagement.Instance.GetTextMessagesByCustomerPhone(PhoneNumber)
        Dim lastMessageTime As DateTime
        For Each message In list
            If lastMessageTime = DateTime.MinValue OrElse lastMessageTime < message.TimeSent Then
                If message.Message.Trim.ToUpper = "STOP" Then
                    optedOut = True
                ElseIf message.Message.Trim.ToUpper = "START" Then
                    optedOut = False
                End If
                lastMessageTime = message.TimeSent
            End If
        Next
        Return optedOut
    End Function

    ''' <summary>
    ''' Modal; the overload below opens the form on a given group.
    ''' </summary>
    Public Shared Sub ShowSettingsForm()
        Dim sf As New SettingsForm
        sf.ShowDialog()
    End Sub
    Public Shared Sub ShowSettingsForm(Group As SettingsForm.SettingsGroup)
        Dim sf As New SettingsForm(Group)
        sf.ShowDialog()
    End Sub
    ''' <summary>
    ''' Runs only on the computer named in AutoCheckComputer, compared without case; unlike
    ''' GetNewMessages, an empty setting disables it. It runs at most once per day, after the
    ''' sSendAt time and outside after-hours. It sends appointment reminders and then the review
    ''' queue, both through SendTextMessage.
    ''' </summary>
    Public Shared Sub SendAutomatedMessages()
        With ShopManagement.Instance

            If .Settings.Setting("BOT.MessageManager.General.AutoCheckComputer").ToUpper = My.Computer.Name.ToUpper Then

                If Not String.IsNullOrEmpty(.GetMessageManagerNumber()) Then
                    ' The stored setting is compared with today's date through implicit
                    ' conversion, so it is a once-per-day gate.
                    If ShopManagement.Instance.Settings.Setting("BOT.MessageManager.dLastAutoText") <> Date.Today Then
                        ' Only the time-of-day part of sSendAt is used: with "9:00 AM", a call at
                        ' 8:30 does nothing and a call at 9:15 proceeds unless IsAfterHours is
                        ' True.
                        If CDate(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.sSendAt")).TimeOfDay < DateTime.Now.TimeOfDay AndAlso Not IsAfterHours() Then
                            ' The day is marked done and saved before any text goes out, so sends
                            ' that fail later in this run are not retried the same day.
                            ShopManagement.Instance.Settings.Setting("BOT.MessageManager.dLastAutoText") = Date.Today
                            ShopManagement.Instance.Settings.Save("BOT.MessageManager.dLastAutoText")
                            If CBool(.Settings.Setting("BOT.MessageManager.IsAutoAppointmentEnabled")) Then
                                ' Targets appointments exactly iDaysAdvance days ahead, passing
                                ' that date as both start and end: with 2, a Monday run covers
                                ' Wednesday.
                                Dim apptdateadvance = DateAdd(DateInterval.Day, ShopManagement.Instance.Settings.Setting("BOT.MessageManager.iDaysAdvance"), Date.Today)
                                Dim appointments = ShopManagement.Instance.GetAppointments(apptdateadvance, apptdateadvance)
                                If appointments IsNot Nothing AndAlso appointments.Count > 0 Then
                                    ' Numbers texted in this run; a customer with two appointments
                                    ' that day, or two customers sharing a phone, get a single
                                    ' reminder.
                                    Dim phoneNumberListMessaged As New List(Of String)
                                    Dim customerIDsMessaged As New List(Of String)

                                    For Each app In appointments
                                        If app.Customer Is Nothing = False Then
                                            ' Labels shorter than three characters switch the
                                            ' confirmed check off. With "CONF", any appointment
                                            ' whose note contains that text, case-sensitively, is
                                            ' skipped.
                                            Dim confirmedLabel As String = .Settings.Setting("BOT.MessageManager.sConfirmedLabel")
                                            If confirmedLabel.Length >= 3 Then
                                                'Customer is flagged... check if note contains confirmed label
                                                If app.Note.Contains(confirmedLabel) Then
                                                    Continue For
                                                End If
                                            End If

                                            Dim phoneList As List(Of PhoneNumberItem) = ShopManagement.Instance.GetCustomerPhones(app.Customer)
                                            Dim smsphone As PhoneNumberItem = Nothing
                                            If IsNothing(phoneList) = False Then smsphone = PhoneNumberItem.GetFirstSMSnumber(phoneList)

                                            ' The stored number is not stripped here, so it must
                                            ' already be exactly ten numeric characters:
                                            ' "5551234567" passes but "555-123-4567" is skipped.
                                            If smsphone IsNot Nothing AndAlso Not smsphone.PhoneNumber = String.Empty AndAlso Not String.IsNullOrEmpty(smsphone.PhoneNumber) AndAlso (Len(smsphone.PhoneNumber) = 10 And IsNumeric(smsphone.PhoneNumber)) Then
                                                If IsOptedOut(smsphone) Then Continue For
                                                Dim msgSend As Boolean = False
                                                For Each number In phoneNumberListMessaged
                                                    If smsphone.PhoneNumber = number Then msgSend = True
                                                Next

                                                If msgSend = False Then
                                                    ' Customer and vehicle are taken from the
                                                    ' appointment inside ReplaceWildCards, and
                                                    ' ReplaceUrls True fills the calendar and review
                                                    ' links.
                                                    Dim Message As String = ReplaceWildCards(.Settings.Setting("BOT.MessageManager.sAutoMessage"), Nothing, Nothing, app, Nothing, True)
                                                    Dim sent As Boolean = SendTextMessage(smsphone.PhoneNumber, Message, app.Customer)
                                                    ' Recorded whether or not the send succeeded, so a
                                                    ' failing number is not tried again in this run.
                                                    phoneNumberListMessaged.Add(smsphone.PhoneNumber)
                                                    If sent Then CreateUnifiedProductLog(UnifiedProductLog.UnifiedActions.AppointmentReminderSent)
                                                End If

                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            ' Both the review manager flag and the auto-review flag must be on for
                            ' the queue to be processed.
                            If CBool(.Settings.Setting("BOT.MessageManager.IsReviewManagerEnabled")) AndAlso CBool(.Settings.Setting("BOT.MessageManager.IsAutoReviewEnabled")) Then
                                Dim messageQueueItems = ShopManagement.Instance.GetTextMessageQueueItems()
                                For Each Item In messageQueueItems
                                    ' Loads the full customer for the queue item before its phones
                                    ' are looked up.
                                    Dim Customer = ShopManagement.Instance.GetCustomer(Item.Customer)
                                    Dim phoneList As List(Of PhoneNumberItem) = ShopManagement.Instance.GetCustomerPhones(Customer)
                                    Dim smsphone As PhoneNumberItem = Nothing
                                    If IsNothing(phoneList) = False Then smsphone = PhoneNumberItem.GetFirstSMSnumber(phoneList)
                                    If smsphone IsNot Nothing AndAlso smsphone.PhoneNumber <> String.Empty Then
                                        ' The template in the item is overwritten with the filled
                                        ' text, and that text is persisted by either
                                        ' UpdateTextMessageQueueItem call below.
                                        Item.Message = ReplaceWildCards(Item.Message, Customer, Nothing, Nothing, Nothing, True)
                                        If Not String.IsNullOrEmpty(smsphone.PhoneNumber) AndAlso (Len(smsphone.PhoneNumber) = 10 And IsNumeric(smsphone.PhoneNumber)) AndAlso Not IsOptedOut(smsphone) Then
                                            If Not SendTextMessage(smsphone.PhoneNumber, Item.Message, Customer) Then Continue For
                                            Item.IsSent = True
                                            ShopManagement.Instance.UpdateTextMessageQueueItem(Item)
                                        End If
                                    End If
                                    ' Every queue item is sent, kept for a later run when the
                                    ' send fails, or marked deleted. Items
                                    ' with no valid SMS phone, or whose phone opted out, are
                                    ' dropped rather than retried the next day.
                                    If Item.IsSent = False Then
                                        Item.IsDeleted = True
                                        ShopManagement.Instance.UpdateTextMessageQueueItem(Item)
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Context resolution comes first. Explicit arguments win; an appointment fills a missing
    ''' customer or vehicle; with no appointment but a customer, the next appointment is fetched.
    ''' Placeholders are then replaced with case-sensitive String.Replace, and unknown bracket tags
    ''' stay in the text. With ReplaceUrls False, the link placeholders stay literal, except that
    ''' the calendar one is blanked when there is no appointment.
    ''' </summary>
    Public Shared Function ReplaceWildCards(Message As String, Customer As CustomerItem, Vehicle As VehicleItem, Appointment As AppointmentItem, WorkOrder As WorkOrderItem, ReplaceUrls As Boolean) As String
        If Appointment IsNot Nothing Then
            If Vehicle Is Nothing AndAlso Appointment.Vehicle IsNot Nothing Then
                Vehicle = Appointment.Vehicle
            End If
            If Customer Is Nothing AndAlso Appointment.Customer IsNot Nothing Then
                Customer = Appointment.Customer
            End If
        ElseIf Customer IsNot Nothing Then
            'Get next applicable appointment automatically
            Appointment = ShopManagement.Instance.GetAppointmentNext(Customer)
        End If
        ' Also covers an appointment found by GetAppointmentNext, which does not fill the vehicle
        ' above.
        If Appointment IsNot Nothing AndAlso Vehicle Is Nothing Then
            Vehicle = Appointment.Vehicle
        End If

        Message = Message.Replace("[ShopPhone]", ShopManagement.Instance.GetShop.Phone)
        Message = Message.Replace("[ShopName]", Utilities.ToProperCase(ShopManagement.Instance.GetShop.Name))
        ' These tags become fixed English text; the two confirm tags give the same wording.
        Message = Message.Replace("[OptOut]", "STOP to stop")
        Message = Message.Replace("[ReplyToConfirm]", "Reply C to confirm")
        Message = Message.Replace("[ReplyCToConfirm]", "Reply C to confirm")

        ' [CustomerName] uses FirstName and falls back to the full ToString when it is empty; both
        ' names go through ToProperCase, and with no customer both become empty.
        Dim customerName As String = String.Empty
        Dim fullName As String = String.Empty
        If Customer IsNot Nothing Then
            customerName = Customer.FirstName
            If customerName = String.Empty Then
                customerName = Customer.ToString
            End If
            fullName = Customer.ToString
        End If

        Message = Message.Replace("[CustomerName]", Utilities.ToProperCase(customerName))
        Message = Message.Replace("[CustomerNameFull]", Utilities.ToProperCase(fullName))
        ' Prefers Company, falling back to FirstName rather than the full name; with no customer
        ' the tag becomes empty.
        Message = Message.Replace("[CompanyOrCustomer]", If(Customer Is Nothing, String.Empty, Utilities.ToProperCase(If(Customer.Company = String.Empty, Customer.FirstName, Customer.Company))))

        If Vehicle IsNot Nothing Then
            ' The vehicle is reloaded through GetVehicle, so unit and license come from that
            ' result rather than the object passed in.
            Vehicle = ShopManagement.Instance.GetVehicle(Vehicle)

            ' With both include flags on, vehicle text "V", unit "12" and license "ABC1" give "V
            ' #12 #ABC1"; an empty unit or license adds nothing.
            Dim vehicleName As String = Vehicle.ToString
            If CBool(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.bIncludeUnit")) Then
                If Vehicle.UnitNumber <> String.Empty Then
                    vehicleName = vehicleName & " #" & Vehicle.UnitNumber
                End If
            End If
            If CBool(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.bIncludeLicense")) Then
                If Vehicle.License <> String.Empty Then
                    vehicleName = vehicleName & " #" & Vehicle.License
                End If
            End If
            Message = Message.Replace("[Vehicle]", vehicleName)
        Else
            ' Without a vehicle the tag becomes the generic word "vehicle", so the sentence still
            ' reads.
            Message = Message.Replace("[Vehicle]", "vehicle")
        End If

        If Appointment IsNot Nothing Then
            ' Short date in the current culture; bIncludeApptTime appends the short time.
            Dim appointmentDate As String = Appointment.AppointmentDate.ToShortDateString
            If CBool(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.bIncludeApptTime")) Then
                appointmentDate = appointmentDate & " " & Appointment.AppointmentDate.ToShortTimeString
            End If
            Message = Message.Replace("[AppointmentDate]", appointmentDate)
            Message = Message.Replace("[AppointmentNote]", Appointment.Note)
            Message = Message.Replace("[AppointmentCategory]", Appointment.Category)
            ' Each inserted link gets a trailing space, keeping text that directly follows the tag
            ' apart from the URL.
            If ReplaceUrls = True Then Message = Message.Replace("[AppointmentAddToCalendarLink]", ConvertAppointmentToCalendarLink(Appointment) & " ")
        Else
            Message = Message.Replace("[AppointmentDate]", String.Empty)
            Message = Message.Replace("[AppointmentNote]", String.Empty)
            Message = Message.Replace("[AppointmentCategory]", String.Empty)
            Message = Message.Replace("[AppointmentAddToCalendarLink]", String.Empty)
        End If

        If ReplaceUrls = True Then
            ' Bypass is off here; a Nothing customer gives a link without a CustomerID.
            Message = Message.Replace("[ReviewLink]", GetReviewShortLink(Customer, False) & " ")

            If WorkOrder IsNot Nothing Then
                Message = Message.Replace("[StatusTrackerLink]", GetStatusTrackerLink(WorkOrder) & " ")
            End If
        End If

        Return Message
    End Function
    ''' <summary>
    ''' The bypass flag and CustomerID are appended to the template before String.Format fills its
    ''' three slots. The GoogleUrl and FacebookUrl settings are URL-encoded, the shop phone is
    ''' inserted as is, and the full URL is passed to HttpHelper.UrlShorten.
    ''' </summary>
    Public Shared Function GetReviewShortLink(Customer As CustomerItem, IsBypass As Boolean) As String
        Dim url As String = "https://shopservices.example/api/ReviewRedirect.aspx?googleurl={0}&facebookurl={1}&shopphone={2}"
        If IsBypass = True Then url = url & "&bypass=true"
        If Customer IsNot Nothing Then url = url & "&CustomerID=" & HttpHelper.UrlEncode(Customer.CustomerID)

        url = String.Format(url, HttpHelper.UrlEncode(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.GoogleUrl")), HttpHelper.UrlEncode(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.FacebookUrl")), ShopManagement.Instance.GetShop.Phone)
        Return HttpHelper.UrlShorten(HttpHelper.UrlShorterType.ReveiwMe, url, True)

    End Function

    ''' <summary>
    ''' WorkOrder must not be Nothing; its unique ID is encoded and the URL is shortened like the
    ''' review link.
    ''' </summary>
    Public Shared Function GetStatusTrackerLink(WorkOrder As WorkOrderItem) As String
        Dim url As String = "https://statustracker.example/statustracker.aspx?shopphone={0}&id={1}"
        url = String.Format(url, ShopManagement.Instance.GetShop.Phone, HttpHelper.UrlEncode(WorkOrder.GetUniqueID))
        Return HttpHelper.UrlShorten(HttpHelper.UrlShorterType.ToYouAndMe, url, True)
    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object holding a String: empty for no appointment, otherwise
    ''' a shortened calendar URL.
    ''' </summary>
    Public Shared Function ConvertAppointmentToCalendarLink(Appointment As AppointmentItem)
        Dim returnValue As String = String.Empty

        If Appointment IsNot Nothing Then


            ' The note gets the vehicle text plus the same unit and license suffixes as
            ' ReplaceWildCards: note "Oil change", vehicle "V" and unit "7" give "Oil change - V
            ' #7". An empty note with a vehicle gives " - V", which is not empty, so the default
            ' text below is used only when neither note nor vehicle text exists.
            Dim note As String = Appointment.Note
            Dim vehicleString As String
            If Appointment.Vehicle IsNot Nothing Then
                vehicleString = Appointment.Vehicle.ToString
                If vehicleString.Trim <> String.Empty Then
                    note = note & " - " & vehicleString

                    If CBool(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.bIncludeUnit")) Then

                        If Appointment.Vehicle.UnitNumber <> String.Empty Then
                            note = note & " #" & Appointment.Vehicle.UnitNumber
                        End If
                    End If
                    If CBool(ShopManagement.Instance.Settings.Setting("BOT.MessageManager.bIncludeLicense")) Then
                        If Appointment.Vehicle.License <> String.Empty Then
                            note = note & " #" & Appointment.Vehicle.License
                        End If
                    End If
                End If
            End If
            If note = String.Empty Then note = "Vehicle Maintenance Appointment"

            Dim url As String = "https://shopservices.example/api/cal.ashx?phone={0}&note={1}&start={2}&end={3}"

            ' Start and end are converted to UTC and formatted as a 24-hour hour followed by an
            ' AM/PM designator, for example "18:30 PM", then each value is URL-encoded.
            Dim urlValues As Object() = {HttpHelper.UrlEncode(ShopManagement.Instance.GetShop.Phone), HttpHelper.UrlEncode(note),
                        HttpHelper.UrlEncode(Appointment.AppointmentDate.ToUniversalTime.ToString("yyyy-MM-dd HH:mm tt")), HttpHelper.UrlEncode(Appointment.AppointmentEndDate.ToUniversalTime.ToString("yyyy-MM-dd HH:mm tt"))}
            url = String.Format(url, urlValues)
            returnValue = HttpHelper.UrlShorten(HttpHelper.UrlShorterType.VehTime, url, True)
        End If

        Return returnValue
    End Function

    Public Shared Sub SendTextMessageFromCommandLine(Customer As CustomerItem, MessageTemplate As String)
        With ShopManagement.Instance
            ' Uses the customer's own Phones list instead of GetCustomerPhones, and sends nothing
            ' when no SMS number is found.
            Dim phone As PhoneNumberItem = PhoneNumberItem.GetFirstSMSnumber(Customer.Phones)
            If Not phone Is Nothing Then
                ' No appointment is passed, so ReplaceWildCards looks up the customer's next
                ' appointment; the Boolean result of the send is discarded.
                Dim message As String = ReplaceWildCards(MessageTemplate, Customer, Nothing, Nothing, Nothing, True)
                SendTextMessage(phone.PhoneNumber, message, Customer)
            End If
        End With
    End Sub

    Public Shared Sub ComposeMessageFromCommandLine(Customer As CustomerItem, MessageText As String)
        ' The passed text is placed in the box before the modal form opens.
        Dim mdf As New MessageDetailForm(Customer)
        mdf.MessageTextBox.Text = MessageText
        mdf.ShowDialog()
    End Sub
    Public Shared Sub CheckCorruptedSettings()


        Try
            ' Reading any setting forces the user config file to load, which raises
            ' ConfigurationException when that file is corrupt.
            Dim test = My.Settings.Theme
        Catch ex As System.Configuration.ConfigurationException
            Try
                ' Deleting the file named in the exception and reloading resets settings to
                ' defaults; other exception types from the read are not caught here.
                Dim filename As String = ex.Filename

                If filename <> "" Then
                    IO.File.Delete(filename)
                    My.Settings.Reload()
                End If
            Catch
            End Try

        End Try
    End Sub

    Public Shared Sub SetTheme()
        ' Applies the stored theme number, then the menu button colors.
        MessageManagerHelper.SetTheme(My.Settings.Theme)
        FormHelper.SetMenuStyle(MainForm.MenuButton, System.Drawing.Color.MediumPurple, System.Drawing.Color.BlueViolet, Color.BlueViolet)


    End Sub
    Public Shared Sub SetTheme(ThemeNumber As Integer)
        ' 0 is silver and 1 is black; any other number leaves the current style unchanged.
        Select Case ThemeNumber
            Case 0
                MessageManagerHelper.Theme.ManagerStyle = DevComponents.DotNetBar.eStyle.Office2010Silver
            Case 1
                MessageManagerHelper.Theme.ManagerStyle = DevComponents.DotNetBar.eStyle.Office2010Black
        End Select
    End Sub
    ''' <summary>
    ''' Reuses an open chat form for the same user, or a Nothing-user form when ChattingWithUser is
    ''' Nothing; otherwise it creates and registers one. The form is then titled, shown through
    ''' Win32Helper.ShowWindowWithoutFocus, rendered, set to Normal and loaded with messages, in
    ''' that order.
    ''' </summary>
    Public Shared Sub ShowChatWindow(ChattingWithUser As EmployeeItem, Title As String)
        Dim tcf As TeamChatForm = Nothing

        Dim errorCount As Integer = 0 'Guarding against possibly collection modified exception
        Dim hasError As Boolean = False
        Do
            hasError = False
            Try
                If TeamChatFormList.Count > 0 Then
                    ' Iterating backwards lets RemoveAt drop disposed forms without shifting
                    ' entries not yet visited.
                    For i As Integer = TeamChatFormList.Count - 1 To 0 Step -1
                        Dim chatForm = TeamChatFormList(i)
                        If chatForm Is Nothing OrElse chatForm.IsDisposed Then
                            TeamChatFormList.RemoveAt(i)
                        Else
                            ' And binds tighter than OrElse, so this reads as (both users Nothing)
                            ' OrElse (form user not Nothing and Equals the requested one).
                            If chatForm.ChattingWithUser Is Nothing And ChattingWithUser Is Nothing OrElse _
                            (Not chatForm.ChattingWithUser Is Nothing AndAlso chatForm.ChattingWithUser.Equals(ChattingWithUser)) Then
                                'The chat with this user is already open
                                tcf = chatForm
                                Exit For
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                ' The scan restarts after an exception, at most 11 passes in all; if every pass
                ' fails, tcf stays Nothing and a new form is created below.
                hasError = True
                errorCount += 1
            End Try
        Loop While hasError = True AndAlso errorCount <= 10

        'No chat window is open for this user yet
        If tcf Is Nothing Then
            tcf = New TeamChatForm(ChattingWithUser)
            TeamChatFormList.Add(tcf)
        End If

        tcf.Text = Title
        Win32Helper.ShowWindowWithoutFocus(tcf)
        tcf.RenderForm()
        tcf.WindowState = FormWindowState.Normal
        tcf.LoadChatMessages()
    End Sub
    ''' <summary>
    ''' Polls the cloud for inbound texts on the configured computer, or on any computer when
    ''' AutoCheckComputer is empty. It stores each new message, confirms appointments on "C", and
    ''' auto-replies after hours. The stored sLastGuid marks where the previous poll stopped, so
    ''' messages are not stored twice.
    ''' </summary>
    Public Shared Sub GetNewMessages()

        With ShopManagement.Instance
            Dim AutoComputer As String = .Settings.Setting("BOT.MessageManager.General.AutoCheckComputer")
            If AutoComputer = String.Empty OrElse AutoComputer.ToUpper = My.Computer.Name.ToUpper Then
                'Run this control

                If My.Settings.bSentAutoComputer = False Then
                    ' Reports this machine's name once; the saved flag keeps later polls from
                    ' repeating it.
                    PhoneHomeHelper.SendMessageManagerComputer(My.Computer.Name)
                    My.Settings.bSentAutoComputer = True
                    My.Settings.Save()
                End If


                If My.Settings.sLastDate <> "" Then
                    Dim LastCheckDate = Convert.ToDateTime(My.Settings.sLastDate)
                    ' DateDiff gives the second date minus the first, made positive below. With
                    ' sLastDate 8:00 and LastCloudCheckDate 9:00, a poll at 9:05 gives 60 and 5
                    ' and exits; at 9:15 the current gap is 15 and the poll proceeds.
                    Dim minutesLastLook As Integer = DateDiff(DateInterval.Minute, .Settings.Setting("BOT.MessageManager.LastCloudCheckDate"), LastCheckDate)
                    Dim minutesCurrentLook As Integer = DateDiff(DateInterval.Minute, .Settings.Setting("BOT.MessageManager.LastCloudCheckDate"), Date.Now)
                    minutesLastLook = IIf(minutesLastLook < 0, minutesLastLook * -1, minutesLastLook)
                    minutesCurrentLook = IIf(minutesCurrentLook < 0, minutesCurrentLook * -1, minutesCurrentLook)
                    If minutesLastLook > 10 AndAlso minutesCurrentLook < 10 Then
                        Exit Sub
                    End If
                End If

                Dim result As String
                If Not String.IsNullOrEmpty(ShopManagement.Instance.GetMessageManagerNumber) Then


                    Dim listParams As New List(Of KeyValuePair(Of String, String))
                    listParams.Add(New KeyValuePair(Of String, String)("smsnumber", ShopManagement.Instance.GetMessageManagerNumber))
                    listParams.Add(New KeyValuePair(Of String, String)("key", .Settings.Setting("BOT.MessageManager.sKey")))
                    Try
                        ' A failed call exits before LastCloudCheckDate is updated, so the next
                        ' call is not throttled by this attempt.
                        result = HttpHelper.ExecuteRalroVexApi("smscheck", listParams, "", "")
                    Catch ex As Exception
                        Exit Sub
                    End Try

                    ' Stamped before the response is parsed, so a response that fails to parse
                    ' still counts as a check.
                    .Settings.Setting("BOT.MessageManager.LastCloudCheckDate") = DateTime.Now
                    .Settings.Save("BOT.MessageManager.LastCloudCheckDate")


                    ' "0" or empty text means nothing new; unparseable JSON leaves Response
                    ' Nothing and nothing is processed.
                    If Not result Is Nothing AndAlso result <> "0" AndAlso result <> String.Empty Then
                        Dim Response As JArray = Nothing
                        Try
                            Response = JArray.Parse(result)
                        Catch
                        End Try

                        Dim cultureUs = New System.Globalization.CultureInfo("en-US", False)
                        Dim usDateFormat = cultureUs.DateTimeFormat ' TO PRESERVE CULTURAL CLARITY
                        If Not Response Is Nothing AndAlso Response.Count > 0 Then
                            'Create a list of customerItems

                            Dim LastGuid As String = .Settings.Setting("BOT.MessageManager.sLastGuid")
                            ' Processing stops at the stored guid, so the entries before it are
                            ' taken as new, newest first. Example: stored G2 and response G4, G3,
                            ' G2, G1 store G4 and G3, then stop, and G4 becomes the new sLastGuid.
                            For i = 0 To Response.Count - 1
                                Dim Msg As JObject = Response(i)
                                Try
                                    If LastGuid <> String.Empty Then
                                        If LastGuid = CStr(Msg("smsguid")) Then
                                            Exit For
                                        End If
                                    End If
                                    Dim from = CStr(Msg("from"))
                                    Dim message = CStr(Msg("body"))
                                    ' The sent date is read with en-US formatting and then
                                    ' converted with ToLocalTime.
                                    Dim dateSent As DateTime = Convert.ToDateTime(Msg("datesent"), usDateFormat).ToLocalTime
                                    Dim SMSguid As String = Msg("smsguid")
                                    Dim mediaUrl As String = Msg("mediaurl")
                                    Dim customer As CustomerItem = Nothing

                                    'Check if customer id is contained in the message
                                    If from = "5555550100" Then
                                        Dim idStartString As String = " [CustomerID="
                                        Dim idEndString As String = "]"
                                        If message.Contains(idStartString) Then
                                            Dim id = ParseHelper.GetStringBetween(message, idStartString, idEndString)
                                            customer = .GetCustomer(New CustomerItem(id))
                                            message = message.Replace(idStartString & id & idEndString, String.Empty)
                                            If customer IsNot Nothing Then
                                                Dim phone = PhoneNumberItem.GetFirstSMSnumber(.GetCustomerPhones(customer))
                                                If phone IsNot Nothing Then
                                                    from = Utilities.RemoveNonNumeric(phone.PhoneNumber)
                                                End If
                                            End If
                                        End If
                                    End If
                                    If customer Is Nothing Then
                                        ' Without a tagged customer, the customer is matched by
                                        ' the sender's phone.
                                        customer = .GetCustomerFromPhone(New PhoneNumberItem(from))
                                    End If

                                    ' Stored before the keyword checks, so STOP and START replies
                                    ' are later seen by IsOptedOut.
                                    Dim ti = New TextMessageItem(from, message, dateSent, customer, TextMessageItem.MessageDirection.Inbound, SMSguid, mediaUrl)
                                    .InsertTextMessageTransaction(ti)
                                    'Check to see if this is an opt out response and we can disable auto responder
                                    Dim bAltered As Boolean = False
                                    If Not customer Is Nothing AndAlso Not String.IsNullOrEmpty(customer.CustomerID) Then
                                        ' Needs a known customer with an ID. "C" confirms through
                                        ' UpdateAppointmentToConfirmed and "STOP" only suppresses
                                        ' the auto-reply; any other text, START included, can get
                                        ' one.
                                        Select Case message.Trim.ToUpper
                                            Case "C"
                                                'Confirmed (Appt Manager)
                                                .UpdateAppointmentToConfirmed(customer)
                                                bAltered = True
                                            Case "STOP"
                                                'Handled by check opt out function

                                                bAltered = True
                                        End Select
                                    End If
                                    'Respond automatically
                                    If bAltered = False Then
                                        ' Auto-replies only after hours, when enabled, with
                                        ' non-empty text, to a known customer, and not to the
                                        ' tagged sender; ReplaceUrls False leaves link tags in the
                                        ' reply literal.
                                        If IsAfterHours() Then
                                            If CBool(.Settings.Setting("BOT.MessageManager.IsAutoRespondEnabled")) Then
                                                Dim msgResponse As String = .Settings.Setting("BOT.MessageManager.AutoRespondMessage")
                                                If msgResponse <> String.Empty Then


                                                    If Not customer Is Nothing Then
                                                        If from <> "5555550100" Then
                                                            msgResponse = ReplaceWildCards(msgResponse, customer, Nothing, Nothing, Nothing, False)
                                                            If SendTextMessage(from, msgResponse, customer) Then CreateUnifiedProductLog(UnifiedProductLog.UnifiedActions.TextMessageAutoResponder)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' If processing the first entry throws before this point, its
                                    ' guid is not saved, and the next poll reads the same entries
                                    ' again.
                                    If i = 0 Then
                                        'Save the newest message guid returned to avoid receiving same text messages in the future

                                        .Settings.Setting("BOT.MessageManager.sLastGuid") = SMSguid
                                        .Settings.Save("BOT.MessageManager.sLastGuid")
                                    End If
                                Catch ex As Exception
                                    'Skip this MSG
                                End Try
                            Next
                        End If
                    End If
                End If
            End If
        End With

    End Sub
    ''' <summary>
    ''' With OnlyIfNewUpdate True the form appears once per upgrade to 102, since the setting is
    ''' saved first. A stored value of 90 shows WhatsNewForm in multi-choice mode; below 85, for
    ''' example 50, the main form is shown, two buttons pulse and the upgrade dialog replaces
    ''' WhatsNewForm. With False, WhatsNewForm always shows with both first-time flags off.
    ''' </summary>
    Public Shared Sub ShowWhatsNewForm(OnlyIfNewUpdate As Boolean, Optional VersionNumber As Integer = Nothing)
        Dim showForm As Boolean = False
        Dim firstTimeViewingMultiChoiceStep As Boolean = False
        Dim firstTimeViewingTypeSearch As Boolean = False

        If OnlyIfNewUpdate = True Then
            If (My.Settings.LastVersionWhatsNewShown < 102) Then
                If (My.Settings.LastVersionWhatsNewShown < 85) Then
                    firstTimeViewingTypeSearch = True
                End If
                showForm = True
                firstTimeViewingMultiChoiceStep = True
                My.Settings.LastVersionWhatsNewShown = 102
                My.Settings.Save()
                Try
                    Dim listParams As New List(Of KeyValuePair(Of String, String))
                    listParams.Add(New KeyValuePair(Of String, String)("ModuleName", "TEXT"))
                    listParams.Add(New KeyValuePair(Of String, String)("ComputerName", My.Computer.Name))
                    listParams.Add(New KeyValuePair(Of String, String)("Version", 102))

                    ' Best-effort report of the upgrade; any failure is ignored and the form logic
                    ' continues.
                    HttpHelper.ExecuteRalroVexApi("updatelog", listParams, "", "")
                Catch
                End Try
            End If
        Else
            showForm = True
        End If

        If showForm = True Then
            WebBrowserControlEmulation.SetWebbrowserEmulation()
            If firstTimeViewingMultiChoiceStep = True Then
                If firstTimeViewingTypeSearch = True Then
                    'Force upgrade window to show this time
                    MainForm.Show()
                    MainForm.ReviewManagerButton.Pulse()
                    MainForm.RequestQueueButton.Pulse()
                    ShowReviewManagerUpgradeForm()
                    Return
                End If
            End If
            Dim wnf As New WhatsNewForm(VersionNumber, firstTimeViewingMultiChoiceStep)
            wnf.Show()
        End If
    End Sub
    ''' <summary>
    ''' Has no As clause, so the Boolean comes back boxed as Object; it is reassigned to
    ''' Globals.IsReviewLicensed after the upgrade dialog.
    ''' </summary>
    Public Shared Function IsReviewLicensed()
        Dim result As Boolean = EvdaTo.LicensingManager.IsModuleLicensed("Review Pro", True)
        Return result
    End Function

    ''' <summary>
    ''' Only times of day are compared, and strictly: with start 18:00 and end 08:00, 20:00 and
    ''' 07:00 return True, while 12:00 and exactly 18:00 return False. SendAutomatedMessages holds
    ''' back during these hours, while GetNewMessages auto-replies only then.
    ''' </summary>
    Public Shared Function IsAfterHours() As Boolean
        With ShopManagement.Instance
            If DateTime.Now.TimeOfDay > CDate(.Settings.Setting("BOT.MessageManager.AutoRespondStartTime")).TimeOfDay _
                Or DateTime.Now.TimeOfDay < CDate(.Settings.Setting("BOT.MessageManager.AutoRespondEndTime")).TimeOfDay Then
                Return True
            Else
                Return False
            End If
        End With
    End Function

    Public Shared Sub ShowReviewManagerUpgradeForm()

        Dim ReviewManagerUpgradeForm As New ReviewManagerUpgradeForm
        ReviewManagerUpgradeForm.ShowDialog()

        ' Licensing is re-read after the modal dialog. The wizard runs only when licensed and both
        ' review URLs are still empty, since GetReviewShortLink builds its link from those
        ' settings.
        Globals.IsReviewLicensed = MessageManagerHelper.IsReviewLicensed()
        If Globals.IsReviewLicensed AndAlso ShopManagement.Instance.Settings.Setting("BOT.MessageManager.GoogleUrl") = String.Empty _
            AndAlso ShopManagement.Instance.Settings.Setting("BOT.MessageManager.FacebookUrl") = String.Empty Then
            ReviewWizardForm.ShowDialog()
        End If
    End Sub
    Public Shared Sub CreateUnifiedProductLog(UnifiedActionId As UnifiedProductLog.UnifiedActions, Optional AdditionalParameters As List(Of KeyValuePair(Of String, String)) = Nothing)
        ' Logs under the MessageManager product with False as the last argument; the synchronous
        ' variant below differs only by passing True.
        UnifiedProductLog.CreateUnifiedProductLog(UnifiedProductLog.UnifiedProducts.MessageManager, UnifiedActionId, AdditionalParameters, False)
    End Sub
    Public Shared Sub CreateUnifiedProductLogSynchronous(UnifiedActionId As UnifiedProductLog.UnifiedActions, Optional AdditionalParameters As List(Of KeyValuePair(Of String, String)) = Nothing)
        UnifiedProductLog.CreateUnifiedProductLog(UnifiedProductLog.UnifiedProducts.MessageManager, UnifiedActionId, AdditionalParameters, True)
    End Sub

End Class
