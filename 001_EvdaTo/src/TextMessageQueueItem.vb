''' <summary>
''' Adds queue identity, queue type and sent/deleted flags to a text message.
''' </summary>
Public Class TextMessageQueueItem
    Inherits TextMessageItem

    Public Property QueueID As Integer
    Public Property QueueTypeID As Integer

    Public Property IsDeleted As Boolean
    Public Property IsSent As Boolean

    Public Sub New()
        MyBase.New()

    End Sub
End Class
