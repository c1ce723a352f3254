Imports System.Windows.Forms
Imports CallerID
Imports EvdaTo

''' <summary>
''' The jobs of CallerID, each from an incoming call through CallRecord, the popup and ProCallHelper to the shop
''' database (see ShopFixture for what the database stand-in answers).
''' </summary>
Public Class CallPopupTests
    Public Sub New()
        ShopFixture.Ready()
    End Sub

    ''' <summary>The chosen customer is saved on the call; the popup gave way to that customer and the call script.</summary>
    Private Shared Sub AssertSavedAndOpened(Record As CallRecord, Popup As CallPopupForm, First As String, Name As String, CallText As String)
        Assert.Equal(CustomerID(First), LoggedCustomer(Record))
        Assert.True(Popup.IsDisposed)
        Assert.Contains(CallText, TakeForm("Customer Information - " & Name))
        TakeForm("Call Script")
    End Sub

    <Fact>
    Public Sub OneMatch_ClickOpensTheCustomerAndTheCallScript()
        Dim Record As New CallRecord("5550100001", "BRAKE A", 1)
        Assert.Equal(CallRecord.CallMatchType.SingleMatch, Record.MatchType)
        Assert.Equal(CustomerID("ADA"), LoggedCustomer(Record))
        Dim Popup As New CallPopupForm(Record)
        Popup.Show()
        Assert.Equal("ADA BRAKE", Popup.HeaderLabel.Text)
        Assert.Equal("(555) 010-0001 • LINE 1", Popup.FooterLabel.Text)

        RaiseClick(Popup.HeaderLabel)

        Assert.True(Popup.IsDisposed)
        Assert.Equal(0, ProCallHelper.PopupCount)
        Dim Information As String = TakeForm("Customer Information - ADA BRAKE")
        Assert.Contains("12 Main St Akron, OH", Information)
        Assert.Contains("(555) 010-0001 <Phone>", Information)
        Assert.StartsWith("Thank you for calling AKRON AUTO CARE.", TakeForm("Call Script"))
    End Sub

    <Fact>
    Public Sub SeveralMatches_ThePickedCustomerIsSavedOnTheCall()
        Dim Record As New CallRecord("(555) 010-0002", "", 2)
        Assert.Equal(CallRecord.CallMatchType.MultipleMatch, Record.MatchType)
        Assert.Equal({"BO", "CY"}, Record.CustomerList.Select(Function(Customer) Customer.FirstName).OrderBy(Function(Name) Name))
        Assert.Equal("", LoggedCustomer(Record))
        Dim Popup As New CallPopupForm(Record)
        Popup.Show()
        Assert.Equal("(555) 010-0002", Popup.HeaderLabel.Text)
        Dim Listed As New List(Of String)
        AnswerNext(Of ListSelectionDialog)(Sub(Dialog)
                                               Dim List As ListBox = Find(Of ListBox)(Dialog, "SelectionListBox")
                                               Listed.AddRange(List.Items.Cast(Of KeyValuePair(Of String, String)).Select(Function(Item) Item.Value))
                                               List.SelectedItem = List.Items.Cast(Of KeyValuePair(Of String, String)).Single(Function(Item) Item.Key = CustomerID("CY"))
                                               Click(Dialog, "OkButton")
                                           End Sub)

        RaiseClick(Popup.MainPanel)

        Assert.Contains(Listed, Function(Value) Value.StartsWith("CY CLUTCH 3 Oak Ave Akron, OH"))
        AssertSavedAndOpened(Record, Popup, "CY", "CY CLUTCH", "(555) 010-0002 on line 2")
    End Sub

    <Fact>
    Public Sub NoMatch_ClickAsksForASearch_DoubleClickSavesTheFoundCustomer()
        Dim Record As New CallRecord("5550100009", "WIRELESS CALLER", 1)
        Assert.Equal(CallRecord.CallMatchType.NoMatch, Record.MatchType)
        Dim Popup As New CallPopupForm(Record)
        Popup.Show()
        Assert.Equal("WIRELESS CALLER", Popup.HeaderLabel.Text)

        RaiseClick(Popup.FooterLabel)
        Assert.Equal("CUSTOMER NOT FOUND - DOUBLE-CLICK TO SEARCH", Popup.FooterLabel.Text)
        Assert.False(Popup.IsDisposed)

        Dim Shown As String = Nothing
        AnswerNext(Of CustomerSearchDialog)(Sub(Dialog)
                                                Find(Of TextBox)(Dialog, "SearchTextBox").Text = "BRAKE"
                                                Click(Dialog, "SearchButton")
                                                Dim List As ListBox = Find(Of ListBox)(Dialog, "CustomersListBox")
                                                List.SelectedIndex = List.Items.Cast(Of CustomerItem).ToList.FindIndex(Function(c) c.CustomerID = CustomerID("ADA"))
                                                Shown = List.Text
                                                Click(Dialog, "OkButton")
                                            End Sub)
        RaiseClick(Popup.HeaderLabel, Twice:=True)
        Assert.StartsWith("ADA BRAKE 12 Main St Akron, OH", Shown)

        AssertSavedAndOpened(Record, Popup, "ADA", "ADA BRAKE", "(555) 010-0009 on line 1")
    End Sub

    <Fact>
    Public Sub CallsAtOnce_StackAndCloseInOrder()
        CallerID.My.MySettings.Default.SecondsDisplay = 1
        Dim Main As New MainFormNew
        Main.Show()
        Dim Arrived As New List(Of CallPopupForm)
        Dim Closed As New List(Of CallPopupForm)
        Dim SlotsAfterFirstClose As Integer() = Nothing
        IO.File.AppendAllText(Utilities.AppPath & "calls.txt", "5550100001,BRAKE A,1" & vbLf & "5550100002,,2" & vbLf & "5550100009,WIRELESS CALLER,3" & vbLf)
        WaitFor(Function()
                    For Each Popup As CallPopupForm In Application.OpenForms.OfType(Of CallPopupForm).Except(Arrived).ToList
                        Arrived.Add(Popup)
                        AddHandler Popup.FormClosed, Sub()
                                                         Closed.Add(Popup)
                                                         If Closed.Count = 1 Then SlotsAfterFirstClose = Arrived.Skip(1).Select(Function(Open) Open.Top).ToArray
                                                     End Sub
                    Next
                    Return Arrived.Count = 3
                End Function)

        Dim Bottom As Integer = Screen.PrimaryScreen.WorkingArea.Bottom - Arrived(0).Height
        Dim Slot As Func(Of Integer, Integer) = Function(N) Bottom - (Arrived(0).Height + 5) * N
        Assert.Equal(3, ProCallHelper.PopupCount)
        Assert.Equal({"ADA BRAKE", "(555) 010-0002", "WIRELESS CALLER"}, Arrived.Select(Function(Popup) Popup.HeaderLabel.Text))
        Assert.Equal({Slot(1), Slot(2), Slot(3)}, Arrived.Select(Function(Popup) Popup.Top))

        WaitFor(Function() Closed.Count = 3)

        Assert.Equal(Arrived, Closed)
        Assert.Equal({Slot(1), Slot(2)}, SlotsAfterFirstClose)
        Assert.Equal(0, ProCallHelper.PopupCount)
        Main.Close()
    End Sub
End Class
