Imports EvdaTo

' The library's own helpers: archives, encryption, JSON, text parsing, service-history sync bookkeeping and reviews.
Public Class HelperTests

    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "evdato-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub UnzipExtractsBesideTheArchiveAndRefusesEntriesOutsideIt()
        Dim folder As String = NewFolder()
        Dim good As String = Path.Combine(folder, "good.zip")
        Using zip As New Ionic.Zip.ZipFile()
            zip.AddEntry("sub/readme.txt", "hello")
            zip.Save(good)
        End Using
        Assert.True(ZipHelper.Unzip(good))
        Assert.Equal("hello", File.ReadAllText(Path.Combine(folder, "sub", "readme.txt")))
        Assert.False(File.Exists(good))

        Dim bad As String = Path.Combine(folder, "bad.zip")
        Using zip As New Ionic.Zip.ZipFile()
            zip.AddEntry("fine.txt", "x")
            zip.AddEntry("../escaped.txt", "x")
            zip.Save(bad)
        End Using
        Assert.False(ZipHelper.Unzip(bad))
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(folder), "escaped.txt")))
        Assert.False(File.Exists(Path.Combine(folder, "fine.txt")))
        Assert.True(File.Exists(bad))
    End Sub

    <Fact>
    Public Sub EncryptionRoundTripsAndGivesEmptyOnBadInput()
        Dim secret As String = EncryptionManager.Encrypt("5555550100~~Review Pro~~" & #3/5/2024#)
        Assert.NotEqual("", secret)
        Assert.DoesNotContain("Review Pro", secret)
        Assert.Equal("5555550100~~Review Pro~~" & #3/5/2024#, EncryptionManager.Decrypt(secret))
        Assert.Equal("", EncryptionManager.Decrypt("not base64!"))
    End Sub

    <Fact>
    Public Sub JsonHelperReadsValuesAndConvertsPairs()
        Assert.Equal("5", New JsonHelper("{""count"":5}").GetValue("count").ToString)
        Assert.Equal("[{""id"":""a"",""value"":""1""}]", JsonHelper.ConvertToJArray(New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("a", "1")}).ToString(Newtonsoft.Json.Formatting.None))
        Assert.Empty(JsonHelper.ConvertToJArray(42))
    End Sub

    <Fact>
    Public Sub ParseHelperCutsBetweenAndAfterMarkers()
        Assert.Equal("42", ParseHelper.GetStringBetween("hi [CustomerID=42] there", " [CustomerID=", "]"))
        Assert.Equal("b.png", ParseHelper.GetStringBetween("src=""a.png"" src=""b.png""", "src=""", """", 5))
        Assert.Equal("", ParseHelper.GetStringBetween("no marker", "(", ")"))
        Assert.Equal("17", ParseHelper.GetStringFrom("Vehicle added:17", ":"))
        Assert.Equal("", ParseHelper.GetStringFrom("none", ":"))
    End Sub

    <Fact>
    Public Sub ServiceHistorySyncFindsRemovedAndChangedChildren()
        Dim cached As New WorkOrderItem With {.WorkOrderID = "7", .LineItems = New List(Of LineItemItem) From {
            New LineItemItem With {.LineItemID = "1", .Description = "Oil"}, New LineItemItem With {.LineItemID = "2", .Description = "Filter"}}}
        Dim current As WorkOrderItem = cached.Clone(False)
        current.LineItems.RemoveAt(1)
        current.LineItems.Add(New LineItemItem With {.LineItemID = "3", .Description = "Wipers"})

        Assert.True(ServiceHistoryUtilities.IsChanged(cached, current))
        Assert.True(ServiceHistoryUtilities.IsChanged(Nothing, current))
        Assert.False(ServiceHistoryUtilities.IsChanged(cached, cached.Clone(False)))

        Dim deletes As New List(Of IServiceHistory)
        ServiceHistoryUtilities.FindServiceHistoryForDelete(deletes, cached, current)
        Assert.Equal("2", deletes.Cast(Of LineItemItem).Single.LineItemID)

        Dim upload As WorkOrderItem = ServiceHistoryUtilities.FindServiceHistoryForInsertUpdate(current, cached).Item1
        Assert.Equal("3", upload.LineItems.Single.LineItemID)
        Assert.Null(ServiceHistoryUtilities.FindServiceHistoryForInsertUpdate(current, current.Clone(False)).Item1)

        Dim emptied As IServiceHistory = New WorkOrderItem With {.WorkOrderID = "8", .LineItems = New List(Of LineItemItem)}
        ServiceHistoryUtilities.SetEmptyChildrenToNull(emptied)
        Assert.Null(CType(emptied, WorkOrderItem).LineItems)
    End Sub

    <Fact>
    Public Sub ALineItemEmployeeWithEditedHoursIsChangedAndNotDeleted()
        Dim cached As New LineItemItem With {.LineItemID = "3", .LineItemEmployees = New List(Of LineItemEmployeeItem) From {
            New LineItemEmployeeItem With {.LineItemEmployeeID = "7", .ActualHours = 1D}}}
        Dim current As LineItemItem = cached.Clone(False)
        current.LineItemEmployees(0).ActualHours = 2.5D

        Assert.True(ServiceHistoryUtilities.IsChanged(cached.LineItemEmployees(0), current.LineItemEmployees(0)))
        Dim deletes As New List(Of IServiceHistory)
        ServiceHistoryUtilities.FindServiceHistoryForDelete(deletes, cached, current)
        Assert.Empty(deletes)
    End Sub

    <Fact>
    Public Sub NewReviewDetailsAreThoseNotStoredYet()
        Dim stored As New ReviewItem.ReviewDetailItem(ReviewItem.ReviewSource.Google) With {.Person = "Ann", .RatingValue = 5, .ReviewText = "Great"}
        Dim again As New ReviewItem.ReviewDetailItem(ReviewItem.ReviewSource.Google) With {.Person = "Ann", .RatingValue = 5, .ReviewText = "Great"}
        Dim fresh As New ReviewItem.ReviewDetailItem(ReviewItem.ReviewSource.Facebook) With {.Person = "Bo", .RatingValue = 4, .ReviewText = "Ok"}
        Dim found = ReviewHelper.GetNewReviewDetails(New List(Of ReviewItem.ReviewDetailItem) From {stored}, New List(Of ReviewItem.ReviewDetailItem) From {again, fresh})
        Assert.Same(fresh, found.Single)
    End Sub
End Class
