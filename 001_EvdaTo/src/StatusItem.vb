''' <summary>
''' Describes one workflow status: its id, display text and sequence position, and whether it may be
''' modified, moved to or moved from. All three flags default to True.
''' </summary>
Public Class StatusItem
    Public Property StatusID As String = String.Empty
    Public Property StatusText As String = String.Empty
    Public Property SequenceNumber As Integer = 0
    Public Property WorkFlowIsModifiable As Boolean = True
    Public Property WorkFlowCanBeMovedTo As Boolean = True
    Public Property WorkFlowCanBeMovedFrom As Boolean = True
    Public Sub New()

    End Sub
    Public Sub New(StatusText As String)
        Me.StatusText = StatusText
    End Sub

End Class
