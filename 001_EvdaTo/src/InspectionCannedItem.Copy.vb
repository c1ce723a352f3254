''' <summary>
''' Holds a reusable recommendation or note for an inspection point, with flags marking it as a
''' default for yellow or red results; both IDs stay -1 unless set.
''' </summary>
Public Class InspectionCannedItem
    Public Enum ItemType
        Recommendation
        Note
    End Enum

    Public MPIPointCannedItemID As Integer = -1
    Public MPIPointID As Integer = -1
    Public Title As String = String.Empty
    Public Description As String = String.Empty
    Public IsDefaultYellow As Boolean = False
    Public IsDefaultRed As Boolean = False
    Public CannedItemtype As ItemType

    Public Sub New()
    End Sub

    Public Sub New(MPIPointCannedItemID As Integer)
        Me.MPIPointCannedItemID = MPIPointCannedItemID
    End Sub
End Class
