''' <summary>
''' Groups inspection points under a header in display order. Points starts as an empty list, and
''' the three-argument constructor leaves MPIHeaderID at -1 while the four-argument one sets it.
''' </summary>
Public Class InspectionGroupItem
    Public MPIGroupID As Integer = -1
    Public MPIHeaderID As Integer = -1
    Public GroupName As String
    Public Sequence As Integer = 0
    Public Points As New List(Of InspectionPointItem)

    Public Sub New()
    End Sub

    Public Sub New(GroupID As Integer, GroupName As String, Sequence As Integer)
        Me.MPIGroupID = GroupID
        Me.GroupName = GroupName
        Me.Sequence = Sequence
    End Sub

    Public Sub New(MPIHeaderID As Integer, GroupID As Integer, GroupName As String, Sequence As Integer)
        Me.MPIHeaderID = MPIHeaderID
        Me.MPIGroupID = GroupID
        Me.GroupName = GroupName
        Me.Sequence = Sequence
    End Sub
End Class
