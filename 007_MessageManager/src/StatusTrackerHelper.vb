''' <summary>
''' Pushes work order status data to the server and texts customers a status tracker message, with
''' both actions gated by one availability check. That check requires the feature, a configured
''' auto-check computer that matches this machine, and the enabled setting. UploadStatusTracker
''' posts at most once per four minutes and keeps its last upload time in settings.
''' SendStatusTrackerLinks sends the templated message once per phone number per call.
''' </summary>
Public Class StatusTrackerHelper
    Private Shared Function IsStatusTrackerAvailable()
        IsStatusTrackerAvailable = True
        If EvdaTo.ShopManagement.Instance.IsFeatureAvailable.MessageManagerStatusTracker = False Then Return False
        ' An empty setting never equals a machine name, so unlike review downloads, this requires
        ' the computer to be named explicitly.
        If EvdaTo.ShopManagement.Instance.Settings.Setting("BOT.MessageManager.General.AutoCheckComputer").ToString.ToUpper <> My.Computer.Name.ToUpper Then Return False
        If CBool(EvdaTo.ShopManagement.Instance.Settings.Setting("BOT.MessageManager.IsStatusTrackerEnabled")) = False Then Return False
        Return True
    End Function

    Public Shared Sub UploadStatusTracker()
        If IsStatusTrackerAvailable() = False Then Exit Sub

        Dim LastCheck As Date = EvdaTo.ShopManagement.Instance.Settings.Setting("BOT.MessageManager.StatusTrackerLastUploadDate")
        ' Example: last upload at 10:00, a call at 10:03 returns; at 10:04 it proceeds.
        If DateDiff(DateInterval.Minute, LastCheck, Date.Now) < 4 Then Exit Sub

        Dim LastStatusItems As List(Of EvdaTo.WorkOrderStatusItem) = EvdaTo.ShopManagement.Instance.GetStatusTrackerItems()
        Dim json As String
        If Not LastStatusItems Is Nothing Then
            If LastStatusItems.Count > 0 Then
                json = EvdaTo.JsonHelper.Serialize(LastStatusItems)
                EvdaTo.HttpHelper.ExecuteRalroVexApiWithPostData("shopinsertworkorderstatus", json)
            End If
        End If
        ' Saved even when there was nothing to post, so an empty check also restarts the
        ' four-minute wait.
        EvdaTo.ShopManagement.Instance.Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastUploadDate", Date.Now)
    End Sub

    Public Shared Sub SendStatusTrackerLinks()
        If IsStatusTrackerAvailable() = False Then Exit Sub

        Dim Message As String = EvdaTo.ShopManagement.Instance.Settings.Setting("BOT.MessageManager.StatusTrackerMessage")
        If Message = String.Empty Then Exit Sub

        Dim CheckedNumbers As New List(Of String)
        Dim Workorders As List(Of EvdaTo.WorkOrderItem) = EvdaTo.ShopManagement.Instance.GetStatusTrackerWorkOrders
        For Each Workorder In Workorders
            If Not Workorder.Customer Is Nothing Then
                Dim CustomerPhoneNumbers As List(Of EvdaTo.PhoneNumberItem) = EvdaTo.ShopManagement.Instance.GetCustomerPhones(Workorder.Customer)
                Dim CustomerPhoneNumber As EvdaTo.PhoneNumberItem = Nothing
                If IsNothing(CustomerPhoneNumbers) = False Then
                    ' Only the first SMS-capable number is considered; if it fails the format or
                    ' opt-out checks, the customer gets no text even when other numbers exist.
                    Dim PN As EvdaTo.PhoneNumberItem = EvdaTo.PhoneNumberItem.GetFirstSMSnumber(CustomerPhoneNumbers)
                    If Not PN Is Nothing Then
                        ' Requires exactly ten characters, all numeric, so a nine-digit number or
                        ' one written with dashes is rejected.
                        If Len(PN.PhoneNumber) = 10 AndAlso IsNumeric(PN.PhoneNumber) = True Then
                            If MessageManagerHelper.IsOptedOut(PN) = False Then CustomerPhoneNumber = PN
                        End If
                    End If
                End If
                If Not CustomerPhoneNumber Is Nothing Then
                    Dim AlreadyChecked As Boolean = False
                    ' Deduplicates by number within this call, so a customer with several tracked
                    ' work orders gets one text, built from the first of those work orders seen.
                    For Each CN In CheckedNumbers
                        If CustomerPhoneNumber.PhoneNumber = CN Then AlreadyChecked = True
                    Next
                    If AlreadyChecked = False Then
                        Dim FinalMessage As String = MessageManagerHelper.ReplaceWildCards(Message, Workorder.Customer, Workorder.Vehicle, Nothing, Workorder, True)
                        Dim Sent As Boolean = MessageManagerHelper.SendTextMessage(CustomerPhoneNumber.PhoneNumber, FinalMessage, Workorder.Customer)
                        ' The number counts as handled even if sending failed, so it is not
                        ' retried for a later work order in this pass; only successful sends are
                        ' logged.
                        CheckedNumbers.Add(CustomerPhoneNumber.PhoneNumber)
                        If Sent Then MessageManagerHelper.CreateUnifiedProductLog(EvdaTo.UnifiedProductLog.UnifiedActions.StatusTrackerSent, Nothing)
                    End If
                End If
            End If
        Next
    End Sub

End Class
