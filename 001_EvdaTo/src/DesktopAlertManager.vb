Public Class DesktopAlertManager

    ''' <summary>
    ''' The field is per instance, not Shared.
    ''' </summary>
    Private _DesktopAlertManager As DesktopAlertManager = Nothing

    Public Class DesktopAlertProperties

    End Class

    Private _PopupCount As Integer = -1

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates one manager the first time it is called on this object and returns that same manager
    ''' on later calls.
    ''' </summary>
    Public Function Instance() As DesktopAlertManager

        If _DesktopAlertManager Is Nothing Then
            _DesktopAlertManager = New DesktopAlertManager
        End If

        Return _DesktopAlertManager

    End Function

    ''' <summary>
    ''' There is no body, so no alert is displayed.
    ''' </summary>
    Public Sub Show()

    End Sub

End Class
