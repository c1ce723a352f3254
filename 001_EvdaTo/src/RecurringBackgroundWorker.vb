Public Class RecurringBackgroundWorker

    ''' <summary>
    ''' The means by which a script will be performed can be passed in and
    ''' called, that is till the end of that code, has been reached,
    ''' then it is gone and asychronous too.
    ''' </summary>
    Public Event DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
    Public Event WorkComplete(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

    Private _BackgroundWorker As New System.ComponentModel.BackgroundWorker
    Private _WorkerTimer As New System.Windows.Forms.Timer
    Private _DelayedStartTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' A thing to make life easier if you need to periodically check
    ''' something from your screen. Such as the status of some task or
    ''' cache while maintaining UI accessibility.
    ''' </summary>
    Public Sub New()
        AddHandler _BackgroundWorker.DoWork, AddressOf BackgroundWorkerDoWork
        AddHandler _BackgroundWorker.RunWorkerCompleted, AddressOf BackgroundWorkerRunWorkerCompleted
        AddHandler _WorkerTimer.Tick, AddressOf WorkerTimer_Tick
    End Sub

    Public Sub StartRecurring(MillisecondsInterval As Integer)
        _WorkerTimer.Interval = MillisecondsInterval
        _WorkerTimer.Enabled = True
        RunWorker()
    End Sub

    Public Sub StartRecurring(StartTime As System.TimeSpan, MillisecondsInterval As Integer)
        Dim currentTime As DateTime = Date.Now
        Dim scheduleTime As DateTime = New DateTime(currentTime.Year, currentTime.Month, currentTime.Day, StartTime.Hours, StartTime.Minutes, StartTime.Seconds)
        If currentTime > scheduleTime Then
            scheduleTime = scheduleTime.AddDays(1)
        End If
        _DelayedStartTimer.Enabled = False
        _DelayedStartTimer.Dispose()
        _DelayedStartTimer = New System.Windows.Forms.Timer

        AddHandler _DelayedStartTimer.Tick, Sub()
                                                StartRecurring(MillisecondsInterval)
                                                _DelayedStartTimer.Enabled = False
                                            End Sub

        _DelayedStartTimer.Interval = scheduleTime.Subtract(currentTime).TotalMilliseconds
        _DelayedStartTimer.Enabled = True
    End Sub

    Public Sub StopRecurring()
        _WorkerTimer.Enabled = False
        _DelayedStartTimer.Enabled = False
    End Sub

    Public Sub RunWorker()
        If _BackgroundWorker.IsBusy Then Return
        _BackgroundWorker.RunWorkerAsync()
    End Sub

    Private Sub BackgroundWorkerDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        RaiseEvent DoWork(sender, e)
    End Sub

    Private Sub BackgroundWorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        RaiseEvent WorkComplete(sender, e)
    End Sub

    Private Sub WorkerTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        RunWorker()
    End Sub

End Class
