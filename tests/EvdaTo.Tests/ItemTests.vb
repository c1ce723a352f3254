Imports EvdaTo

' The service-history items, phone numbers and appointments as the backends fill them.
Public Class ItemTests

    Private Shared Function Order(id As String, ParamArray lines As String()) As WorkOrderItem
        Return New WorkOrderItem With {.WorkOrderID = id, .LocationID = "1", .Status = "Open",
            .LineItems = lines.Select(Function(l) New LineItemItem With {.LineItemID = l, .Description = "Oil"}).ToList}
    End Function

    <Fact>
    Public Sub ItemsMatchByTypeAndIdAndCompareDetails()
        Dim first As WorkOrderItem = Order("7", "1")
        Dim sameId As WorkOrderItem = Order("7", "1")
        sameId.LocationID = "2"
        Assert.True(first.Equals(sameId))
        Assert.False(first.DetailEquals(sameId))
        Assert.False(first.Equals(New CategoryItem With {.CategoryID = "7"}))

        Dim copy As WorkOrderItem = first.Clone(False)
        Assert.NotSame(first, copy)
        Assert.True(first.DetailEquals(copy))
        Assert.Equal("1", copy.LineItems.Single.LineItemID)
    End Sub

    <Fact>
    Public Sub RecommendationListsEveryMissingPart()
        Assert.Equal("Recommendation date must be specified. A category must be selected. A customer must be selected. A vehicle must be selected. Recommendation text cannot be blank.",
                     New RecommendationItem().IsValid(False))
        Dim valid As New RecommendationItem With {.RecommendDate = #3/5/2024#, .Category = "Brakes", .RecommendText = "Pads",
            .Customer = New CustomerItem With {.CustomerID = "4"}, .Vehicle = New VehicleItem With {.VehicleID = "9"}}
        Assert.Equal("", valid.IsValid(False))
    End Sub

    <Fact>
    Public Sub PhoneNumbersFormatAndPickTheTextingNumber()
        Dim phone As New PhoneNumberItem("(555) 123-4567")
        Assert.Equal("(555) 123-4567", phone.ToString)
        Assert.Equal("555-123-4567", phone.ToStringWithHyphens)
        Assert.Equal("1234567", phone.GetLast7(False))
        Assert.Equal("12345", New PhoneNumberItem("12345").ToString)

        Dim secondary As New PhoneNumberItem("5550000001") With {.IsSecondarySMS = True}
        Dim primary As New PhoneNumberItem("5550000002") With {.IsPrimarySMS = True}
        Assert.Same(primary, PhoneNumberItem.GetFirstSMSnumber(New List(Of PhoneNumberItem) From {New PhoneNumberItem("5550000003"), secondary, primary}))
        Assert.Same(secondary, PhoneNumberItem.GetFirstSMSnumber(New List(Of PhoneNumberItem) From {secondary}))
        Assert.Null(PhoneNumberItem.GetFirstSMSnumber(Nothing))
    End Sub

    <Fact>
    Public Sub AppointmentDropOffFallsBackAndEndAddsHours()
        Dim appointment As New AppointmentItem With {.AppointmentDate = #3/5/2024 9:00:00 AM#, .Hours = 1.5D}
        Assert.Equal(#3/5/2024 9:00:00 AM#, appointment.DropOffDate)
        Assert.Equal(#3/5/2024 10:30:00 AM#, appointment.AppointmentEndDate)
        appointment.DropOffDate = #3/4/2024 5:00:00 PM#
        Assert.Equal(#3/4/2024 5:00:00 PM#, appointment.DropOffDate)
        appointment.DropOffDate = Date.MinValue
        Assert.Equal(#3/5/2024 9:00:00 AM#, appointment.DropOffDate)
    End Sub
End Class
