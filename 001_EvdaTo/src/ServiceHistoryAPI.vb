''' <summary>
''' Fetches service history upload flags from the shopgetservicehistory API call and deserializes
''' them into a new instance.
''' </summary>
Public Class ServiceHistoryAPI
    Public Property ServiceHistoryInitialUploadCompleted() As Boolean = True
    Public Property ServiceHistoryUploadNeeded() As Boolean = False
    Public Property ServiceHistoryResendAllHistory() As Boolean = False
    Public Property ServiceHistoryFullLoggingNeeded() As Boolean = False


    Public Shared Function GetServiceHistoryAPI() As ServiceHistoryAPI
        Dim Result As New ServiceHistoryAPI()
        Try
            ' A failed call or an empty reply keeps the defaults: initial upload completed, with
            ' no upload, no resend and no full logging.
            Dim json As String = HttpHelper.ExecuteRalroVexApi("shopgetservicehistory")
            If json <> String.Empty Then
                Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ServiceHistoryAPI)(json)
            End If
        Catch ex As Exception
        End Try
        Return Result
    End Function

End Class
