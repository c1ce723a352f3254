Public Class ParseHelper

    ''' <summary>
    ''' The text after the first Marker, for example ("id:42", ":") gives "42". Empty when the
    ''' marker is not found.
    ''' </summary>
    Public Shared Function GetStringFrom(Text As String, Marker As String) As String
        Dim Index As Integer = Text.IndexOf(Marker)
        If Index < 0 Then Return String.Empty
        Return Text.Substring(Index + Marker.Length)
    End Function

    Public Shared Function GetStringBetween(Text As String, Lead As String, [End] As String) As String
        Return GetStringBetween(Text, Lead, [End], 0)
    End Function

    ''' <summary>
    ''' The text between the first Lead at or after Start and the next End after it, for example
    ''' ("a (b) c", "(", ")") gives "b". Empty when either is not found.
    ''' </summary>
    Public Shared Function GetStringBetween(Text As String, Lead As String, [End] As String, Start As Integer) As String
        If Start < 0 OrElse Start > Text.Length Then Return String.Empty
        Dim LeadIndex As Integer = Text.IndexOf(Lead, Start)
        If LeadIndex < 0 Then Return String.Empty
        LeadIndex += Lead.Length
        Dim EndIndex As Integer = Text.IndexOf([End], LeadIndex)
        If EndIndex < 0 Then Return String.Empty
        Return Text.Substring(LeadIndex, EndIndex - LeadIndex)
    End Function
End Class
