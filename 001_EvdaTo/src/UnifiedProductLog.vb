''' <summary>
''' Records a product action on the vendor API (request unifiedproductlog), for example a sent
''' appointment reminder.
''' </summary>
Public Class UnifiedProductLog

    Public Enum UnifiedProducts
        EvdaTo
        MessageManager
    End Enum

    Public Enum UnifiedActions
        CymeRioRepairLogin
        AppointmentReminderSent
        TextMessageAutoResponder
        StatusTrackerSent
    End Enum

    Public Shared Sub CreateUnifiedProductLog(Product As UnifiedProducts, Action As UnifiedActions, IsSynchronous As Boolean)
        CreateUnifiedProductLog(Product, Action, Nothing, IsSynchronous)
    End Sub

    ''' <summary>
    ''' Synchronous calls wait for the API. Otherwise the call runs on its own thread.
    ''' </summary>
    Public Shared Sub CreateUnifiedProductLog(Product As UnifiedProducts, Action As UnifiedActions, AdditionalParameters As List(Of KeyValuePair(Of String, String)), IsSynchronous As Boolean)
        Dim Parameters As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("productid", CInt(Product).ToString),
            New KeyValuePair(Of String, String)("actionid", CInt(Action).ToString),
            New KeyValuePair(Of String, String)("computer", Environment.MachineName)}
        If AdditionalParameters IsNot Nothing Then Parameters.AddRange(AdditionalParameters)
        If IsSynchronous Then
            HttpHelper.ExecuteRalroVexApi("unifiedproductlog", Parameters)
        Else
            HttpHelper.ExecuteRalroVexApiAsync("unifiedproductlog", Parameters)
        End If
    End Sub
End Class
