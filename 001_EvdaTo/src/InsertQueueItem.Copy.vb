''' <summary>
''' Describes one queued insert: an object held as a string, its service-history object type, and an
''' action that defaults to ServiceHistoryInsert, the only value the enum defines.
''' </summary>
Public Class InsertQueueItem
    Public Property InsertQueueId As Integer = 0
    Public Property InsertObject As String = String.Empty
    Public Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType = ShopManagement.ServiceHistoryObjectType.None
    Public Property QueueAction As QueueActions = QueueActions.ServiceHistoryInsert

    Public Enum QueueActions As Integer
        ServiceHistoryInsert = 1
    End Enum
End Class
