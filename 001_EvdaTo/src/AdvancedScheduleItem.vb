''' <summary>
''' Plain data holder for one advanced schedule entry: a canned job paired with odometer and day
''' intervals, labor hours, recommendation text and two auto-add flags.
''' </summary>
Public Class AdvancedScheduleItem
    Public Property AdvancedScheduleID As String = String.Empty
    Public Property CannedJob As New CannedJobItem
    Public Property AutoAddRecommendation As Boolean = False
    Public Property AutoAddAppointment As Boolean = False
    Public Property LaborHours As Decimal = 0
    Public Property OdometerInterval As Integer = 0
    Public Property DaysInterval As Integer = 0
    Public Property Recommendation As String = String.Empty
End Class
