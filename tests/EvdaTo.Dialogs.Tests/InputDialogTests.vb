Imports System.Windows.Forms
Imports EvdaTo

Public Class InputDialogTests

    <Fact>
    Public Sub MultiSelectKeepsChecksMadeWhileFiltered()
        Dim Items As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("t1", "Repair - Idle Time: 2.50 minutes"),
            New KeyValuePair(Of String, String)("t2", "Estimate - Idle Time: 1.00 minutes"),
            New KeyValuePair(Of String, String)("t3", "Parts - Idle Time: 9.00 minutes")}
        AnswerNext(Of MultiSelectDialog)(Sub(Dialog)
                                             Dim List = Find(Of CheckedListBox)(Dialog, "ItemsCheckedListBox")
                                             List.SetItemChecked(0, True)
                                             Find(Of TextBox)(Dialog, "SearchTextBox").Text = "estimate"
                                             Assert.Equal(1, List.Items.Count)
                                             List.SetItemChecked(0, True)
                                             Find(Of TextBox)(Dialog, "SearchTextBox").Text = String.Empty
                                             Click(Dialog, "OkButton")
                                         End Sub)

        Dim Result = Dialogs.ShowMultiSelectDialog("Select sessions", Items)

        Assert.Equal({"t1", "t2"}, Result.Select(Function(Pair) Pair.Key))
    End Sub

    <Fact>
    Public Sub MultiSelectCancelReturnsNothing()
        AnswerNext(Of MultiSelectDialog)(Sub(Dialog) Click(Dialog, "CancelDialogButton"))

        Assert.Null(Dialogs.ShowMultiSelectDialog("Select", New List(Of KeyValuePair(Of String, String)), True, True, True))
    End Sub

    <Fact>
    Public Sub InputBoxReturnsTheTextOrNothingOnCancel()
        AnswerNext(Of BasicInputForm)(Sub(Dialog)
                                          Find(Of TextBox)(Dialog, "InputTextBox").Text = "C:\MaxxTraxx"
                                          Click(Dialog, "OkButton")
                                      End Sub)
        Assert.Equal("C:\MaxxTraxx", Dialogs.ShowInputBox("Copy and paste the path", "Enter Path", "C:\Program Files"))

        AnswerNext(Of BasicInputForm)(Sub(Dialog) Click(Dialog, "CancelDialogButton"))
        Assert.Null(Dialogs.ShowInputBox("Copy and paste the path", "Enter Path", "C:\Program Files"))
    End Sub

    <Fact>
    Public Sub DateDialogReturnsTheChosenDateOrNothingOnCancel()
        AnswerNext(Of DateSelectionDialog)(Sub(Dialog)
                                               Find(Of MonthCalendar)(Dialog, "DateCalendar").SetDate(#3/14/2026#)
                                               Click(Dialog, "OkButton")
                                           End Sub)
        Assert.Equal(#3/14/2026#, Dialogs.ShowDateDialog(#3/1/2026#, "Black-out date"))

        AnswerNext(Of DateSelectionDialog)(Sub(Dialog) Click(Dialog, "CancelDialogButton"))
        Assert.Equal(Nothing, Dialogs.ShowDateDialog(#3/1/2026#))
    End Sub

    <Fact>
    Public Sub TitleDescriptionKeepsTheIDOrReturnsNothingOnCancel()
        AnswerNext(Of TitleDescriptionDialog)(Sub(Dialog)
                                                  Find(Of TextBox)(Dialog, "TitleTextBox").Text = "Reminder"
                                                  Click(Dialog, "OkButton")
                                              End Sub)
        Dim Result = Dialogs.ShowTitleDescriptionDialog(New TitleDescriptionItem("7", "Old", "Your car is ready"))
        Assert.Equal({"7", "Reminder", "Your car is ready"}, {Result.ID, Result.Title, Result.Description})

        AnswerNext(Of TitleDescriptionDialog)(Sub(Dialog) Click(Dialog, "CancelDialogButton"))
        Assert.Null(Dialogs.ShowTitleDescriptionDialog())
    End Sub
End Class
