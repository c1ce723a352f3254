' Rounds a time to the nearest :00 or :30 by stepping one minute at a time.
Imports System.Runtime.CompilerServices


Public Class DateTimeHelper
    Public Shared Function RoundTimeToNearestHalfHour(ByVal Input As DateTime) As DateTime
        Dim multi As Integer
        ' Minutes 0–15 and 31–45 round down and the rest round up, so 10:15 gives 10:00, 10:16
        ' gives 10:30 and 10:46 gives 11:00. Seconds are left as they are.
        If Input.Minute <= 15 OrElse (Input.Minute > 30 AndAlso Input.Minute <= 45) Then
            multi = -1
        Else
            multi = 1
        End If

        While Not Input.Minute = 0 AndAlso Not Input.Minute = 30
            Input = Input.AddMinutes(multi)
        End While

        Return Input
    End Function
End Class
