''' <summary>
''' Represents one SMS message to or from a phone number, optionally linked to a customer. It
''' carries direction, time, a message GUID and a media URL. Shared helpers convert the direction to
''' and from the "IN"/"OUT" text codes, and two checks test the message body for an inline image or
''' an achievements link.
''' </summary>
Public Class TextMessageItem
    Public Enum MessageDirection
        Inbound
        Outbound
    End Enum

    Public Property Phone As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property Direction As MessageDirection
    Public Property TimeSent As DateTime = Date.Now
    Public Property Customer As CustomerItem = Nothing

    Public Property ContactName As String = String.Empty
    Public Property MessageGuid As String = String.Empty
    Public Property MediaUrl As String = String.Empty

    Public Sub New()

    End Sub

    Public Sub New(PhoneNumber As String, Message As String, TimeSent As DateTime, Customer As CustomerItem, Direction As MessageDirection, MessageGuid As String, MediaUrl As String)
        Phone = PhoneNumber
        Me.Message = Message
        Me.TimeSent = TimeSent

        If Customer IsNot Nothing Then
            Me.Customer = Customer
            ' ContactName takes the customer's text form only when a customer is given, and
            ' otherwise stays empty.
            ContactName = Customer.ToString
        End If

        Me.Direction = Direction
        Me.MessageGuid = MessageGuid
        Me.MediaUrl = MediaUrl
    End Sub

    Public Shared Function DirectionToString(Direction As MessageDirection) As String
        Dim Res As String = String.Empty

        Select Case Direction
            Case MessageDirection.Inbound
                Res = "IN"
            Case MessageDirection.Outbound
                Res = "OUT"
        End Select

        Return Res
    End Function

    Public Shared Function DirectionFromString(DirectionText As String) As MessageDirection
        ' The match is case-sensitive, so "in", "out", an empty string or any other text falls
        ' through to Inbound.
        Select Case DirectionText
            Case "IN"
                Return TextMessageItem.MessageDirection.Inbound
            Case "OUT"
                Return TextMessageItem.MessageDirection.Outbound
        End Select

        Return MessageDirection.Inbound
    End Function

    Public Function IsValid() As Boolean
        ' see if this message contains a disallowed image (inline image - contains src)
        If Message.Contains("img src") Then
            Return False
        End If

        Return True
    End Function

    Public Function IsAchievement() As Boolean
        Dim Res As Boolean = False

        ' Lower-casing first makes this match any casing of the page name anywhere in the text.
        If Message.ToLower.Contains("achievements.aspx") Then
            Res = True
        End If

        Return Res
    End Function

End Class
