Imports EvdaTo

''' <summary>
''' Composes one text to a customer (with the vehicle, appointment or work order it is about) or
''' to a phone number. Placeholders in the text are filled by MessageManagerHelper.ReplaceWildCards
''' when it is sent through MessageManagerHelper.SendTextMessage.
''' </summary>
Public Class MessageDetailForm
    Private _Customer As CustomerItem
    Private _Vehicle As VehicleItem
    Private _Appointment As AppointmentItem
    Private _WorkOrder As WorkOrderItem
    Private _Templates As List(Of TitleDescriptionItem)

    Public Sub New(Customer As CustomerItem, Vehicle As VehicleItem, Appointment As AppointmentItem, WorkOrder As WorkOrderItem)
        InitializeComponent()
        _Customer = Customer
        _Vehicle = Vehicle
        _Appointment = Appointment
        _WorkOrder = WorkOrder
    End Sub

    ''' <summary>
    ''' The customer is looked up from the number.
    ''' </summary>
    Public Sub New(PhoneNumber As String)
        Me.New(ShopManagement.Instance.GetCustomerFromPhone(New PhoneNumberItem(PhoneNumber)), Nothing, Nothing, Nothing)
        PhoneComboBox.Text = Utilities.RemoveNonNumeric(PhoneNumber)
    End Sub

    Public Sub New(Customer As CustomerItem, Vehicle As VehicleItem)
        Me.New(Customer, Vehicle, Nothing, Nothing)
    End Sub

    Public Sub New(Customer As CustomerItem, Vehicle As VehicleItem, Appointment As AppointmentItem)
        Me.New(Customer, Vehicle, Appointment, Nothing)
    End Sub

    Public Sub New(Customer As CustomerItem)
        Me.New(Customer, Nothing, Nothing, Nothing)
    End Sub

    Private Sub MessageDetailForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim History As List(Of TextMessageItem) = Nothing
        If _Customer IsNot Nothing Then
            ContactLabel.Text = _Customer.ToString
            Dim Phones = ShopManagement.Instance.GetCustomerPhones(_Customer)
            If Phones IsNot Nothing Then
                For Each Phone In Phones
                    PhoneComboBox.Items.Add(Phone.PhoneNumber)
                Next
                Dim SmsPhone = PhoneNumberItem.GetFirstSMSnumber(Phones)
                If PhoneComboBox.Text = String.Empty AndAlso SmsPhone IsNot Nothing Then PhoneComboBox.Text = SmsPhone.PhoneNumber
            End If
            History = ShopManagement.Instance.GetTextMessagesByCustomer(_Customer)
        ElseIf PhoneComboBox.Text <> String.Empty Then
            History = ShopManagement.Instance.GetTextMessagesByCustomerPhone(New PhoneNumberItem(PhoneComboBox.Text))
        End If
        If History IsNot Nothing Then
            For Each Message In History
                HistoryListBox.Items.Add(String.Format("{0:g} {1} {2}", Message.TimeSent, If(Message.Direction = TextMessageItem.MessageDirection.Inbound, "<", ">"), Message.Message))
            Next
        End If

        _Templates = ShopManagement.Instance.GetTextMessageTemplates()
        If _Templates IsNot Nothing Then
            For Each Template In _Templates
                TemplateComboBox.Items.Add(Template.Title)
            Next
        End If
    End Sub

    Private Sub TemplateComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TemplateComboBox.SelectedIndexChanged
        If TemplateComboBox.SelectedIndex >= 0 Then MessageTextBox.Text = _Templates(TemplateComboBox.SelectedIndex).Description
    End Sub

    Private Sub SendButton_Click(sender As Object, e As EventArgs) Handles SendButton.Click
        Dim Message As String = MessageManagerHelper.ReplaceWildCards(MessageTextBox.Text, _Customer, _Vehicle, _Appointment, _WorkOrder, True)
        MessageManagerHelper.SendTextMessage(PhoneComboBox.Text, Message, _Customer)
        Close()
    End Sub
End Class
