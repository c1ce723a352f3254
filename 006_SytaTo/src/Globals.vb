''' <summary>
''' Connection settings shared by the connection dialog and the main form.
''' </summary>
Module Globals

    Public Odbc As String = String.Empty
    Public UserName As String = String.Empty
    Public Password As String = String.Empty

End Module
