''' <summary>
''' Offers two logging paths. WriteLog appends timestamped lines to debug.txt in the application
''' folder, but only when that file already exists, so creating the file switches local logging on.
''' WriteCloudLog sends a "temporarylog" request through HttpHelper.ExecuteRalroVexApi. Both swallow
''' their exceptions so logging cannot fail the caller.
''' </summary>
Public Class DebugHelper
    Public Shared Sub WriteLog(LogData As String)
        Try
            If IO.File.Exists(AppPath() & "debug.txt") Then
                Using sw As New IO.StreamWriter(AppPath() & "debug.txt", True)
                    ' The timestamp uses the current culture's default date format.
                    sw.WriteLine(Date.Now.ToString + ": " + LogData)
                End Using
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub WriteCloudLog(LogType As String, EventName As String, Message As String, ThirdPartyResponse As String)
        ' Cloud logging is skipped whenever code runs inside an ASP.NET request with a current
        ' HttpContext.
        If System.Web.HttpContext.Current Is Nothing Then
            Try
                HttpHelper.ExecuteRalroVexApi(New HttpHelper.RalroVexApiParameters With {
                    .RequestType = "temporarylog",
                    .AdditionalParametersList = New List(Of KeyValuePair(Of String, String)) From {
                             New KeyValuePair(Of String, String)("LogType", LogType),
                             New KeyValuePair(Of String, String)("Event", EventName),
                             New KeyValuePair(Of String, String)("Message", Message),
                             New KeyValuePair(Of String, String)("ThirdPartyResponse", ThirdPartyResponse)
                        }
                    })
            Catch ex As Exception

            End Try
        End If
    End Sub
End Class
