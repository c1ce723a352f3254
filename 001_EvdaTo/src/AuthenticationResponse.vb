''' <summary>
''' Holds either an authentication token or an error message, each defaulting to empty.
''' </summary>
Public Class AuthenticationResponse
    Public Property Token As String = String.Empty
    Public Property ErrorMessage As String = String.Empty
End Class
