''' <summary>
''' Holds a named service interval as a day increment and an odometer increment, both starting at
''' zero.
''' </summary>
Public Class ServiceIntervalItem
    Public Sub New()
        Description = String.Empty
        AddDays = 0
        AddOdometer = 0
    End Sub
    Public Property Description As String
    Public Property AddDays As Integer
    Public Property AddOdometer As Integer

    Public Function IsZero() As Boolean
        ' True only when both increments are 0.
        Return (AddDays = 0 And AddOdometer = 0)
    End Function
End Class
