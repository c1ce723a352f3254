Imports System.Windows.Forms
Imports EvdaTo
Imports MessageManager

''' <summary>
''' The jobs that read the shop's settings and data through ShopManagement.Instance, connected the
''' way the program connects: config.ini beside the program names the system and the DSN that
''' stubs/ShopDatabase/setup.sh created. With no key made, GetMessageManagerNumber stays empty,
''' so sending and polling stop at the activation check.
''' </summary>
<Collection("MessageManager")>
Public Class ShopDatabaseTests
    Inherits WebStandInTest

    Private Const ShopSystem As String = "MaxxTraxx"
    Private Const ShopDsn As String = "BOT_MAXXTRAXX"

    Private Shared ReadOnly Property Shop As ShopManagement
        Get
            If Not File.Exists(Utilities.AppPath & "config.ini") Then INIHelper.WriteConfig(ShopSystem, ShopDsn)
            ' Without a reachable DSN the program would open its connection dialog; fail instead.
            Dim Connection = ShopManagement.ManagementTypeToShopManagement(ShopManagement.ManagementNameToManagementType(ShopSystem)).GetDatabaseConnectionSettings
            Connection.DSN = ShopDsn
            If Not New DatabaseConnectionManager(Connection).IsValidConnection Then Throw New InvalidOperationException("DSN " & ShopDsn & " does not connect; run stubs/ShopDatabase/setup.sh")
            Return ShopManagement.Instance
        End Get
    End Property

    ''' <summary>Connects first, so that no test reaches ShopManagement.Instance without config.ini.</summary>
    Public Sub New()
        Assert.NotNull(Shop)
    End Sub

    Private Shared Sub SetInvalidActivation()
        Shop.Settings.Setting("BOT.MessageManager.sMsgNum1") = "555"
        Shop.Settings.Setting("BOT.MessageManager.sMsgNum2") = "010"
        Shop.Settings.Setting("BOT.MessageManager.sMsgNum3") = "0199"
        Shop.Settings.Setting("BOT.MessageManager.sKey") = "no key was made"
    End Sub

    ' --- Start-up / activation: a number without its key is not used ---
    <Fact>
    Public Sub SendTextMessage_SendsNothingWithoutActivatedNumber()
        SetInvalidActivation()
        Assert.Equal(String.Empty, Shop.GetMessageManagerNumber)
        MessageManagerHelper.SendTextMessage("(555) 123-0001", "Your car is ready", Nothing)
        Assert.Equal(0, VendorRequests("sendtextmessage"))
    End Sub

    ' --- Receive texts: no poll without an activated number ---
    <Fact>
    Public Sub GetNewMessages_DoesNotPollWithoutActivatedNumber()
        SetInvalidActivation()
        Shop.Settings.Setting("BOT.MessageManager.General.AutoCheckComputer") = String.Empty
        MessageManagerHelper.GetNewMessages()
        Assert.Equal(0, VendorRequests("smscheck"))
    End Sub

    ' --- Appointment reminders and review requests: the day is not used up without a number ---
    <Fact>
    Public Sub SendAutomatedMessages_WaitsForActivatedNumber()
        SetInvalidActivation()
        Shop.Settings.Setting("BOT.MessageManager.General.AutoCheckComputer") = My.Computer.Name
        Shop.Settings.Setting("BOT.MessageManager.dLastAutoText") = "1/1/2012"
        MessageManagerHelper.SendAutomatedMessages()
        Assert.Equal("1/1/2012", Shop.Settings.Setting("BOT.MessageManager.dLastAutoText"))
        Assert.Equal(0, VendorRequests("sendtextmessage"))
    End Sub

    ' --- Status tracker: off unless enabled for this computer ---
    <Fact>
    Public Sub StatusTracker_OffUntilEnabled()
        Shop.Settings.Setting("BOT.MessageManager.General.AutoCheckComputer") = My.Computer.Name
        Shop.Settings.Setting("BOT.MessageManager.IsStatusTrackerEnabled") = False
        Dim LastUpload = Shop.Settings.Setting("BOT.MessageManager.StatusTrackerLastUploadDate")
        StatusTrackerHelper.UploadStatusTracker()
        StatusTrackerHelper.SendStatusTrackerLinks()
        Assert.Equal(LastUpload, Shop.Settings.Setting("BOT.MessageManager.StatusTrackerLastUploadDate"))
        Assert.Equal(0, VendorRequests("shopinsertworkorderstatus"))
    End Sub

    ' --- Team chat: the team window opens once and is brought back after that; a chat with one employee opens ---
    <Fact>
    Public Sub TeamChat_ShowChatWindowOpensOneTeamWindow()
        Dim Helper As New TeamChatHelper
        Helper.ShowChatWindow()
        Helper.ShowChatWindow()
        Assert.Single(Application.OpenForms.OfType(Of TeamChatNewForm))
        Dim Employee As New EmployeeItem("2") With {.Name = "CLUTCH, BO"}
        MessageManagerHelper.ShowChatWindow(Employee, Employee.Name)
        Dim Chat As TeamChatForm = Application.OpenForms.OfType(Of TeamChatForm).Single(Function(f) f.Text = Employee.Name)
        Assert.True(Chat.Visible)
        Chat.Close()
        Application.OpenForms.OfType(Of TeamChatNewForm).First.Close()
    End Sub

    ' --- Command line: a customer without an SMS number gets nothing ---
    <Fact>
    Public Sub SendTextMessageFromCommandLine_SkipsCustomerWithoutSmsNumber()
        Dim Customer As New CustomerItem("42")
        Customer.Phones = New List(Of PhoneNumberItem)
        MessageManagerHelper.SendTextMessageFromCommandLine(Customer, "Hi [CustomerName]")
        Assert.Equal(0, VendorRequests("sendtextmessage"))
    End Sub

    <Fact>
    Public Sub ReplaceWildCards_FillsCustomerAndFixedTexts()
        Dim Customer As New CustomerItem("42") With {.FirstName = "ADA"}
        Dim Text = MessageManagerHelper.ReplaceWildCards("Hi [CustomerName], your [Vehicle] [AppointmentDate]is ready. [ReplyCToConfirm] [OptOut] [ReviewLink]", Customer, Nothing, Nothing, Nothing, False)
        Assert.Equal("Hi Ada, your vehicle is ready. Reply C to confirm STOP to stop [ReviewLink]", Text)
    End Sub

    ' --- Review requests: a review page address with its own query reaches the redirect page whole ---
    <Fact>
    Public Sub GetReviewShortLink_PassesGoogleUrlWhole()
        Dim GoogleUrl As String = "https://g.page/r/CaBc123/review?hl=en&authuser=0"
        Shop.Settings.Setting("BOT.MessageManager.GoogleUrl") = GoogleUrl
        Dim Query = System.Web.HttpUtility.ParseQueryString(New Uri(LongUrl(MessageManagerHelper.GetReviewShortLink(Nothing, False))).Query)
        Assert.Equal(GoogleUrl, Query("googleurl"))
    End Sub

    <Fact>
    Public Sub IsOptedOut_LastStopOrStartDecides()
        Dim Number As String = "555" & New Random().Next(1000000, 9999999)
        Dim Phone As New PhoneNumberItem(Number)
        Dim Earlier As Date = Date.Now.AddMinutes(-10)
        Shop.InsertTextMessageTransaction(New TextMessageItem(Number, " stop ", Earlier, Nothing, TextMessageItem.MessageDirection.Inbound, Guid.NewGuid.ToString, ""))
        Assert.True(MessageManagerHelper.IsOptedOut(Phone))
        Shop.InsertTextMessageTransaction(New TextMessageItem(Number, "START", Earlier.AddMinutes(2), Nothing, TextMessageItem.MessageDirection.Inbound, Guid.NewGuid.ToString, ""))
        Assert.False(MessageManagerHelper.IsOptedOut(Phone))
    End Sub

    ' --- Auto-reply after hours: the window wraps midnight ---
    <Fact>
    Public Sub IsAfterHours_WindowWrapsMidnight()
        Shop.Settings.Setting("BOT.MessageManager.AutoRespondStartTime") = Date.Now.AddHours(2)
        Shop.Settings.Setting("BOT.MessageManager.AutoRespondEndTime") = Date.Now.AddHours(-2)
        Assert.Equal(Date.Now.Hour < 2 OrElse Date.Now.Hour >= 22, MessageManagerHelper.IsAfterHours())
        Shop.Settings.Setting("BOT.MessageManager.AutoRespondStartTime") = Date.Now.AddHours(-2)
        Assert.True(MessageManagerHelper.IsAfterHours())
    End Sub
End Class
