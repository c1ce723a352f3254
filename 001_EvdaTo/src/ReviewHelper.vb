Imports Newtonsoft.Json.Linq

''' <summary>
''' Downloads a shop's review pages and reads the reviews from their schema.org data (the
''' application/ld+json blocks with aggregateRating and review).
''' </summary>
Public Class ReviewHelper

    Public Class ReviewUrl
        Public Property Source As ReviewItem.ReviewSource
        Public Property Url As String

        Public Sub New(Source As ReviewItem.ReviewSource, Url As String)
            Me.Source = Source
            Me.Url = Url
        End Sub
    End Class

    Private _ReviewUrls As List(Of ReviewUrl)

    ''' <summary>
    ''' Holds one ReviewItem per page that could be read.
    ''' </summary>
    Public Event ReviewDownloadComplete(Reviews As List(Of ReviewItem))

    Public Sub New(ReviewUrls As List(Of ReviewUrl))
        _ReviewUrls = ReviewUrls
    End Sub

    ''' <summary>
    ''' Returns at once. The reviews arrive through ReviewDownloadComplete, raised on a worker
    ''' thread.
    ''' </summary>
    Public Sub GetReviews()
        Dim thread As New System.Threading.Thread(Sub() RaiseEvent ReviewDownloadComplete(DownloadReviews()))
        thread.Start()
    End Sub

    Private Function DownloadReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)
        For Each Url In _ReviewUrls
            Dim Request As New WebRequestHelper
            Dim Html As String = Request.MakeRequest(New WebRequestHelper.RequestParameters With {.Url = Url.Url, .Method = WebRequestHelper.RequestMethod.HttpGet, .ContentType = WebRequestHelper.RequestContentType.TextHtml, .AllowRedirect = True})
            Dim Review As ReviewItem = ReadReviews(Url.Source, Html)
            If Review IsNot Nothing Then Reviews.Add(Review)
        Next
        Return Reviews
    End Function

    Private Shared Function ReadReviews(Source As ReviewItem.ReviewSource, Html As String) As ReviewItem
        Const Lead As String = "<script type=""application/ld+json"">"
        Dim Position As Integer = Html.IndexOf(Lead)
        Do While Position >= 0
            Try
                Dim Data As JObject = JObject.Parse(ParseHelper.GetStringBetween(Html, Lead, "</script>", Position))
                If Data("aggregateRating") IsNot Nothing Then
                    Dim Review As New ReviewItem With {.Source = Source,
                        .AverageRating = CDec(Data("aggregateRating")("ratingValue")),
                        .TotalRatings = CInt(Data("aggregateRating")("reviewCount"))}
                    For Each Detail As JToken In If(Data("review"), New JArray)
                        Review.ReviewDetails.Add(New ReviewItem.ReviewDetailItem(Source) With {
                            .Person = CStr(Detail("author")("name")),
                            .RatingValue = CInt(Detail("reviewRating")("ratingValue")),
                            .ReviewDate = CDate(Detail("datePublished")),
                            .ReviewText = If(CStr(Detail("reviewBody")), String.Empty)})
                    Next
                    Return Review
                End If
            Catch ex As Exception
            End Try
            Position = Html.IndexOf(Lead, Position + Lead.Length)
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' All details of all sources, newest first.
    ''' </summary>
    Public Shared Function MergeAndSortReviewDetails(Reviews As List(Of ReviewItem)) As List(Of ReviewItem.ReviewDetailItem)
        Return Reviews.SelectMany(Function(x) x.ReviewDetails).OrderByDescending(Function(x) x.ReviewDate).ToList
    End Function

    ''' <summary>
    ''' The details of NewDetails that OldDetails does not hold (ReviewDetailItem.Equals).
    ''' </summary>
    Public Shared Function GetNewReviewDetails(OldDetails As List(Of ReviewItem.ReviewDetailItem), NewDetails As List(Of ReviewItem.ReviewDetailItem)) As List(Of ReviewItem.ReviewDetailItem)
        Return NewDetails.Where(Function(x) Not OldDetails.Contains(x)).ToList
    End Function
End Class
