''' <summary>
''' Named, ordered group of inspection points under an inspection header. Points is created empty
''' along with the instance, so points can be added right away.
''' </summary>
Public Class InspectionGroupItem
    Public MPIGroupID As Integer = -1
    Public MPIHeaderID As Integer = -1
    Public GroupName As String
    Public Sequence As Integer = 0
    Public Points As New List(Of InspectionPointItem)
    Public Sub New()

    End Sub
    ''' <summary>
    ''' This overload leaves MPIHeaderID at its -1 default. Use the four-argument form when the
    ''' header is known.
    ''' </summary>
    Public Sub New(ByVal GroupID As Integer, ByVal GroupName As String, ByVal Sequence As Integer)
        MPIGroupID = GroupID
        Me.GroupName = GroupName
        Me.Sequence = Sequence
    End Sub
    Public Sub New(ByVal MPIHeaderID As Integer, ByVal GroupID As Integer, ByVal GroupName As String, ByVal Sequence As Integer)
        Me.MPIHeaderID = MPIHeaderID
        MPIGroupID = GroupID
        Me.GroupName = GroupName
        Me.Sequence = Sequence
    End Sub
End Class
