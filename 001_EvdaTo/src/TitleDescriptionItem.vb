''' <summary>
''' A plain data holder for an optional ID with a title and description, filled through the
''' constructors or properties.
''' </summary>
Public Class TitleDescriptionItem
    Public Property ID As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Description As String = String.Empty

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This overload leaves ID as an empty string.
    ''' </summary>
    Public Sub New(Title As String, Description As String)
        Me.Title = Title
        Me.Description = Description
    End Sub

    Public Sub New(ID As String, Title As String, Description As String)
        Me.ID = ID
        Me.Title = Title
        Me.Description = Description
    End Sub
End Class
