''' <summary>
''' Picks one date, starting at the given one (today when it is Nothing).
''' </summary>
Public Class DateSelectionDialog
    Public Property IsCancelled As Boolean = True
    Public Property SelectedDate As Date = Nothing

    Public Sub New(DefaultDate As Date)
        InitializeComponent()
        If DefaultDate <> Nothing Then DateCalendar.SetDate(DefaultDate)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        SelectedDate = DateCalendar.SelectionStart
        IsCancelled = False
        Close()
    End Sub
End Class
