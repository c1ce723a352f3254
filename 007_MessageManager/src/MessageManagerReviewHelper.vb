''' <summary>
''' Downloads the shop's Facebook and Google reviews, stores them, texts alerts about fresh ones,
''' and keeps the review-request queue badge on the main form current. DownloadReviews checks the
''' licence, time of day, computer, enabled flag and a three-hour throttle, then passes the
''' configured URLs to ReviewHelper. ReviewHelper's ReviewDownloadComplete event then drives saving,
''' texting and the server post. PopulateQueue runs queue filling on a BackgroundWorker, where
''' DoWork stores the count in _QueueCount and RunWorkerCompleted turns it into badge text.
''' </summary>
Public Class MessageManagerReviewHelper
    Private _PopulateQueueBackgroundWorker As System.ComponentModel.BackgroundWorker

    Private Shared _Instance As MessageManagerReviewHelper
    Public Shared ReadOnly Property Instance() As MessageManagerReviewHelper
        Get
            If _Instance Is Nothing Then
                _Instance = New MessageManagerReviewHelper
            End If
            Return _Instance
        End Get
    End Property

    Public Sub New()
        _PopulateQueueBackgroundWorker = New System.ComponentModel.BackgroundWorker
        AddHandler _PopulateQueueBackgroundWorker.DoWork, AddressOf PopulateQueueBackgroundWorker_DoWork
        AddHandler _PopulateQueueBackgroundWorker.RunWorkerCompleted, AddressOf PopulateQueueBackgroundWorker_RunWorkerCompleted
    End Sub

    Public Event RefreshReviews()

    ''' <summary>
    ''' IsForcedDownload skips only the three-hour throttle; the licence, time window, computer and
    ''' enabled checks still apply.
    ''' </summary>
    Public Sub DownloadReviews(IsForcedDownload As Boolean)
        Dim licensed As Boolean = Globals.IsReviewLicensed
        If licensed = False Then Exit Sub
        ' The window is exclusive at both ends: at exactly 07:00:00 or 19:00:00, or at 19:30, no
        ' check runs unless the shop phone matches the number below.
        Dim DoReviewCheck As Boolean = (Date.Now.TimeOfDay > New TimeSpan(7, 0, 0) And Date.Now.TimeOfDay < New TimeSpan(19, 0, 0))
        If DoReviewCheck = False Then
            If EvdaTo.ShopManagement.Instance.GetShop.Phone = "5550100001" Then DoReviewCheck = True
        End If
        If DoReviewCheck = False Then Exit Sub
        Dim SM As EvdaTo.ShopManagement = EvdaTo.ShopManagement.Instance

        Dim AutoCheckComputer_Setting As String = SM.Settings.Setting("BOT.MessageManager.General.AutoCheckComputer")
        ' An empty computer setting lets any machine download; otherwise only the named computer
        ' does, compared case-insensitively.
        If AutoCheckComputer_Setting <> String.Empty Then
            If AutoCheckComputer_Setting.ToUpper <> My.Computer.Name.ToUpper Then Exit Sub
        End If

        Dim ReviewsEnabled As Boolean = SM.Settings.Setting("BOT.MessageManager.IsReviewManagerEnabled")
        If ReviewsEnabled = False Then Exit Sub

        Dim LastCheck As Date = SM.Settings.Setting("BOT.MessageManager.LastReviewCheckDate")
        If IsForcedDownload = False Then
            ' Example: last check at 10:00, a call at 12:30 gives 2 and returns; at 13:00 it gives
            ' 3 and proceeds.
            If DateDiff(DateInterval.Hour, LastCheck, Date.Now) < 3 Then Exit Sub
        End If

        ' Saved before downloading, so the next unforced call waits three hours even if this
        ' download yields no reviews.
        SM.Settings.SetSettingAndSave("BOT.MessageManager.LastReviewCheckDate", Date.Now)

        Dim ReviewUrls As New List(Of EvdaTo.ReviewHelper.ReviewUrl)
        Dim FacebookUrlSetting As Object = SM.Settings.Setting("BOT.MessageManager.FacebookUrl")
        If FacebookUrlSetting <> String.Empty Then
            ReviewUrls.Add(New EvdaTo.ReviewHelper.ReviewUrl(EvdaTo.ReviewItem.ReviewSource.Facebook, FacebookUrlSetting))
        End If

        Dim GoogleUrlSetting As Object = SM.Settings.Setting("BOT.MessageManager.GoogleUrl")
        If GoogleUrlSetting <> String.Empty Then
            ReviewUrls.Add(New EvdaTo.ReviewHelper.ReviewUrl(EvdaTo.ReviewItem.ReviewSource.Google, GoogleUrlSetting))
        End If

        ' With neither URL set the list is empty, but the download is still started.
        Dim ReviewHelper As New EvdaTo.ReviewHelper(ReviewUrls)
        AddHandler ReviewHelper.ReviewDownloadComplete, AddressOf ReviewDownloadComplete
        ReviewHelper.GetReviews()
    End Sub

    Private Sub ReviewDownloadComplete(Reviews As List(Of EvdaTo.ReviewItem))
        ' An empty download changes nothing locally and posts nothing to the server.
        If Reviews.Count > 0 = False Then Exit Sub

        'SAVE SUMMARY
        EvdaTo.ShopManagement.Instance.InsertOrUpdateReviewSummary(Reviews)

        ' Stored reviews are read after the summary update, and their details are flattened into
        ' one sorted list so they can be compared with the downloaded details.
        Dim CurrentItems As List(Of EvdaTo.ReviewItem) = EvdaTo.ShopManagement.Instance.GetReviews()

        Dim OldReviewDetails As List(Of EvdaTo.ReviewItem.ReviewDetailItem) = EvdaTo.ReviewHelper.MergeAndSortReviewDetails(CurrentItems)
        Dim NewReviewDetails As List(Of EvdaTo.ReviewItem.ReviewDetailItem) = EvdaTo.ReviewHelper.MergeAndSortReviewDetails(Reviews)
        Dim IsolatedReviewDetails As List(Of EvdaTo.ReviewItem.ReviewDetailItem) = EvdaTo.ReviewHelper.GetNewReviewDetails(OldReviewDetails, NewReviewDetails)
        If IsolatedReviewDetails.Count > 0 Then

            'SEND TEXT MESSAGE - MAX 3, IF ANYTHING WITHIN LAST WEEK

            Dim Index As Integer = 0
            For Each Item In IsolatedReviewDetails
                ' Only details dated within the last seven days are texted, at most three and in
                ' list order; older new details are still archived below.
                If Item.ReviewDate > DateAdd(DateInterval.Day, -7, Date.Now) Then
                    Dim TM As New EvdaTo.TextMessageItem
                    TM.ContactName = Item.Person
                    TM.Phone = "5550100002"
                    ' Any source other than Facebook is labelled GOOGLE; the message gives the
                    ' rating text, the person, then the review text passed through Truncate with a
                    ' limit of 200.
                    TM.Message = String.Format("NEW {2} REVIEW: {0} {3} {1}", Item.RatingToText, EvdaTo.Utilities.Truncate(Item.ReviewText, 200, True), If(Item.Source = EvdaTo.ReviewItem.ReviewSource.Facebook, "FACEBOOK", "GOOGLE"), Item.Person)
                    TM.TimeSent = Date.Now
                    EvdaTo.ShopManagement.Instance.InsertTextMessageTransaction(TM)
                    Index += 1
                    If Index = 3 Then Exit For
                End If
            Next

            'ARCHIVE DETAILS / REFRESH PANE
            EvdaTo.ShopManagement.Instance.InsertReviewDetail(IsolatedReviewDetails)
            ' Raised only when new details were found and archived, whatever their dates.
            RaiseEvent RefreshReviews()
        End If

        ' Before posting, each downloaded item's details are reduced through GetNewReviewDetails
        ' against the stored item with the same source; items with no stored match keep all their
        ' details.
        For Each Item In Reviews
            For Each CurrentItem In CurrentItems
                If Item.Source = CurrentItem.Source Then
                    Item.ReviewDetails = EvdaTo.ReviewHelper.GetNewReviewDetails(CurrentItem.ReviewDetails, Item.ReviewDetails)
                End If
            Next
        Next


        'SEND TO SERVER
        Dim post As String = EvdaTo.JsonHelper.Serialize(Reviews)
        EvdaTo.HttpHelper.ExecuteRalroVexApiWithPostData("reviewsinsert", post)
    End Sub

    ''' <summary>
    ''' Written by DoWork on the worker thread and read in RunWorkerCompleted once the work has
    ''' finished.
    ''' </summary>
    Private _QueueCount As Integer = 0
    Public Sub PopulateQueue()
        If Globals.IsReviewLicensed = False Then Exit Sub
        ' A call while the worker is running is dropped rather than queued.
        If _PopulateQueueBackgroundWorker.IsBusy = True Then Exit Sub
        Me._PopulateQueueBackgroundWorker.RunWorkerAsync()
    End Sub

    Private Sub PopulateQueueBackgroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        EvdaTo.ShopManagement.Instance.InsertTextMessageQueueReviewRequests()
        _QueueCount = EvdaTo.ShopManagement.Instance.GetTextMessageQueueItems.Count
    End Sub

    Private Sub PopulateQueueBackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' On failure the badge keeps its previous text.
        If e.Error IsNot Nothing Then
            EvdaTo.DebugHelper.WriteLog("Review queue not filled: " & e.Error.Message)
            Exit Sub
        End If
        ' 0 or less clears the badge, 1 to 99 shows the number (42 shows "42"), and 100 or more
        ' shows "!".
        Select Case _QueueCount
            Case Is <= 0
                MainForm.RequestQueueButton.NotificationMarkText = String.Empty
            Case Is > 99
                MainForm.RequestQueueButton.NotificationMarkText = "!"
            Case Else
                MainForm.RequestQueueButton.NotificationMarkText = _QueueCount
        End Select
    End Sub

End Class
