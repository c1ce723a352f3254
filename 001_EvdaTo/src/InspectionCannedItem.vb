''' <summary>
''' Predefined recommendation or note text linked to an inspection point by MPIPointID. Both IDs
''' default to -1, and the default yellow and red flags start False until they are set.
''' </summary>
Public Class InspectionCannedItem
    Public MPIPointCannedItemID As Integer = -1
    Public MPIPointID As Integer = -1
    Public Title As String = String.Empty
    Public Description As String = String.Empty
    Public IsDefaultYellow As Boolean = False
    Public IsDefaultRed As Boolean = False
    Public CannedItemtype As ItemType
    Public Enum ItemType
        Recommendation = 0
        Note = 1
    End Enum
    Public Sub New()
    End Sub
    Public Sub New(MPIPointCannedItemID As Integer)
        Me.MPIPointCannedItemID = MPIPointCannedItemID
    End Sub
End Class
