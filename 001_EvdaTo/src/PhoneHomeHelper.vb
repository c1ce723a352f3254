Public Class PhoneHomeHelper

    ''' <summary>
    ''' Tells the vendor API which computer checks the shop's text messages.
    ''' </summary>
    Public Shared Sub SendMessageManagerComputer(ComputerName As String)
        HttpHelper.ExecuteRalroVexApi("messagemanagercomputer", New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("computer", ComputerName)})
    End Sub
End Class
