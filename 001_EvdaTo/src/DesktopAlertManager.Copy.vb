''' <summary>
''' Handles showing Desktop Alerts
''' </summary>
Public Class DesktopAlertManager
    Private _DesktopAlertManager As DesktopAlertManager = Nothing
    Private _PopupCount As Integer = -1
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a DesktopAlertManager on the first call and returns that same object on later calls.
    ''' The cache field is per instance, not Shared.
    ''' </summary>
    Public Function Instance() As DesktopAlertManager
        If _DesktopAlertManager Is Nothing Then
            _DesktopAlertManager = New DesktopAlertManager
        End If

        Return _DesktopAlertManager
    End Function

    Public Sub Show()
    End Sub

    Public Class DesktopAlertProperties
    End Class
End Class
