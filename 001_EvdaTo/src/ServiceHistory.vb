''' <summary>
''' Shares a pipe delimiter and a skip list of property names, initially UniqueID.
''' </summary>
Public Class ServiceHistory
    Public Const Delimiter = "|"
    Public Shared Property ListOfSkippedProperties As New List(Of String) From {"UniqueID"}
End Class
