Imports System.Windows.Forms
Imports EvdaTo

Public Class ListSelectionDialogTests
    Private ReadOnly _Customers As New List(Of KeyValuePair(Of String, String)) From {
        New KeyValuePair(Of String, String)("C1", "Ann Lee 1 Main St"),
        New KeyValuePair(Of String, String)("C2", "Bob Ray 2 Oak Ave")}

    <Fact>
    Public Sub ChosenPairIsReturned()
        AnswerNext(Of ListSelectionDialog)(Sub(Dialog)
                                               Find(Of ListBox)(Dialog, "SelectionListBox").SelectedIndex = 1
                                               Click(Dialog, "OkButton")
                                           End Sub)

        Dim Result = Dialogs.ShowListSelectDialog("Select", _Customers)

        Assert.Equal("C2", Result.Key)
    End Sub

    <Fact>
    Public Sub CancelLeavesTheKeyNothing()
        AnswerNext(Of ListSelectionDialog)(Sub(Dialog)
                                               Find(Of ListBox)(Dialog, "SelectionListBox").SelectedIndex = 1
                                               Click(Dialog, "CancelDialogButton")
                                           End Sub)

        Assert.Null(Dialogs.ShowListSelectDialog("Select", _Customers).Key)
    End Sub

    <Fact>
    Public Sub OkWithoutSelectionKeepsTheDialogOpen()
        AnswerNext(Of ListSelectionDialog)(Sub(Dialog)
                                               Click(Dialog, "OkButton")
                                               Assert.True(Dialog.Visible)
                                               Find(Of ListBox)(Dialog, "SelectionListBox").SelectedIndex = 0
                                               Click(Dialog, "OkButton")
                                           End Sub)

        Assert.Equal("C1", Dialogs.ShowListSelectDialog("Select", _Customers).Key)
    End Sub

    <Fact>
    Public Sub ChosenStringIsReturned()
        AnswerNext(Of ListSelectionDialog)(Sub(Dialog)
                                               Find(Of ListBox)(Dialog, "SelectionListBox").SelectedItem = "BOT_VAST"
                                               Click(Dialog, "OkButton")
                                           End Sub)

        Assert.Equal("BOT_VAST", Dialogs.ShowListSelectDialog("Select", New List(Of String) From {"BOT_M1SK", "BOT_VAST"}))
    End Sub
End Class
