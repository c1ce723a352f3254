''' <summary>
''' Queue entry that holds a string payload, the service history type it belongs to and the action
''' to perform. The constructor sets id 0, an empty payload, type None and ServiceHistoryInsert, the
''' only action defined.
''' </summary>
Public Class InsertQueueItem
    Enum QueueActions
        ServiceHistoryInsert = 1
    End Enum
    Public Sub New()
        InsertQueueId = 0
        InsertObject = String.Empty
        ServiceHistoryObjectType = EvdaTo.ShopManagement.ServiceHistoryObjectType.None
        QueueAction = QueueActions.ServiceHistoryInsert
    End Sub
    Public Property InsertQueueId As Integer
    Public Property InsertObject As String
    Public Property ServiceHistoryObjectType As EvdaTo.ShopManagement.ServiceHistoryObjectType
    Public Property QueueAction As QueueActions
End Class
