''' <summary>
''' One checklist point inside a group. It holds its month and mile intervals, the canned jobs and
''' items linked to it, and the recorded result as a PointDecision color, a note, recommendation
''' text and a detail id.
''' </summary>
Public Class InspectionPointItem
    Public MPIGroupID As Integer = -1
    Public MPIPointID As Integer = -1
    Public Description As String = String.Empty
    Public MonthInterval As Integer = 0
    Public MileInterval As Integer = 0
    Public Category As String = String.Empty
    Public CategoryID As String = String.Empty
    <ExcludeFromApiResponse()>
    Public Property CannedJobList As New List(Of CannedJobItem)
    <ExcludeFromApiResponse()>
    Public Property CannedItemList As New List(Of InspectionCannedItem)
    Public Sequence As Integer
    ''' <summary>
    ''' Decision defaults to None because None is the zero member, so a point that has not been
    ''' rated reads as None.
    ''' </summary>
    Enum PointDecision
        None = 0
        Green = 1
        Yellow = 2
        Red = 3
    End Enum
    Public MPIDetailID As Integer
    Public GroupName As String = String.Empty
    Public RecommendText As String = String.Empty
    Public Note As String = String.Empty
    Public Decision As PointDecision
    <ExcludeFromApiResponse()>
    Public Property Recommendation() As RecommendationItem
    Public Sub New()
    End Sub
    Public Sub New(ByVal MPIPointID As Integer, ByVal MPIGroupID As Integer, ByVal Description As String, ByVal Sequence As Integer)
        Me.MPIPointID = MPIPointID
        Me.MPIGroupID = MPIGroupID
        Me.Description = Description
        Me.Sequence = Sequence
    End Sub
    ''' <summary>
    ''' This overload leaves MPIGroupID at -1 and Sequence at 0.
    ''' </summary>
    Public Sub New(ByVal MPIPointID As Integer, ByVal Description As String)
        Me.MPIPointID = MPIPointID
        Me.Description = Description
    End Sub

End Class
