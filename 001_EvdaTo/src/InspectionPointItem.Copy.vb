''' <summary>
''' Holds one inspection point in two parts, as the inline markers show. The question side has the
''' point and group IDs, description, intervals, category and order. The answer side has the detail
''' ID, recommendation text, note and color decision, with canned jobs and canned items attached as
''' lists.
''' </summary>
Public Class InspectionPointItem
    Public Enum PointDecision
        None
        Green
        Yellow
        Red
    End Enum

    Public MPIGroupID As Integer = -1
    Public MPIPointID As Integer = -1
    Public Description As String = String.Empty '<--Question
    Public MonthInterval As Integer = 0
    Public MileInterval As Integer = 0
    Public Category As String = String.Empty
    Public CategoryID As String = String.Empty
    Public Sequence As Integer

    <ExcludeFromApiResponse> Public Property CannedJobList As New List(Of CannedJobItem)
    <ExcludeFromApiResponse> Public Property CannedItemList As New List(Of InspectionCannedItem)
    Public MPIDetailID As Integer
    Public GroupName As String = String.Empty
    Public RecommendText As String = String.Empty
    Public Note As String = String.Empty
    ''' <summary>
    ''' Decision has no initializer, so a new point starts at None, the enum's first value (0).
    ''' </summary>
    Public Decision As PointDecision
    '< --Answer

    <ExcludeFromApiResponse> Public Property Recommendation As RecommendationItem

    Public Sub New()
    End Sub

    ''' <summary>
    ''' MPIGroupID is assigned here but stays -1 in the two-argument overload below.
    ''' </summary>
    Public Sub New(MPIPointID As Integer, MPIGroupID As Integer, Description As String, Sequence As Integer)
        Me.MPIPointID = MPIPointID
        Me.MPIGroupID = MPIGroupID
        Me.Description = Description
        Me.Sequence = Sequence
    End Sub

    ''' <summary>
    ''' Leaves MPIGroupID at -1 and Sequence at 0.
    ''' </summary>
    Public Sub New(MPIPointID As Integer, Description As String)
        Me.MPIPointID = MPIPointID
        Me.Description = Description
    End Sub
End Class
