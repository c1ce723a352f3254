''' <summary>
''' Describes a service interval as days and odometer distance to add; IsZero holds only when both
''' are zero, as after construction.
''' </summary>
Public Class ServiceIntervalItem

    Public Property Description As String
    Public Property AddDays As Integer
    Public Property AddOdometer As Integer

    Public Function IsZero() As Boolean
        Return AddDays = 0 And AddOdometer = 0
    End Function

    Public Sub New()
        Description = String.Empty
        AddDays = 0
        AddOdometer = 0
    End Sub

End Class
