' Describes one event in a vehicle's history and renders it either as a list control or as an HTML
' block. Both renderings show the title and description, then the technician's name and a positive
' dollar amount joined with bullets. An image is shown when ImageGuid is set, with its URL built
' from that GUID.
Imports System.Web.Script.Serialization

Public Class TimeLineItem
    ''' <summary>
    ''' TypeID defaults to Unknown until a caller assigns one of these event kinds.
    ''' </summary>
    Public Enum TimeLineType
        Unknown
        InspectionCreated
        InspectionStarted
        InspectionCompleted
        TextMessage
        VehicleImageCaptured
        InspectionImageCaptured
        AppointmentScheduled
        WorkOrderCreated
        WorkOrderPosted
        RecommendationCreated
        UnsoldRevisionCreated
        RevisionSold
        PhoneCall
        LineItemCompleted
        Payment
        StatusChanged
        WorkOrderPhaseChanged
    End Enum

    Public Property TypeID As TimeLineType = TimeLineType.Unknown
    Public Property ItemID As String = String.Empty
    ''' <summary>
    ''' Vehicle and Technician start as new objects, so the renderers can read Technician.Name
    ''' without a null check.
    ''' </summary>
    Public Property Vehicle As New VehicleItem
    Public Property DateTimeStamp As DateTime
    Public Property Title As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property Technician As New EmployeeItem
    Public Property Dollars As Decimal = 0
    Public Property ImageGuid As String = String.Empty

    Public Function toListItemControl() As BaseListItemControl
        Dim c As New BaseListItemControl
        c.Title = Title
        c.Description = Description

        ' The segments are joined with " • " only between non-empty parts, e.g. description "Brake
        ' check", technician "Lee" and 45 dollars give "Brake check • Lee • $45.00" under US
        ' currency formatting.
        If Technician.Name <> String.Empty Then
            If c.Description <> String.Empty Then c.Description &= " • "
            c.Description &= Technician.Name
        End If

        ' Zero and negative amounts are never shown.
        If Dollars <> 0 AndAlso Dollars > 0 Then
            If c.Description <> String.Empty Then c.Description &= " • "
            c.Description &= FormatCurrency(Dollars)
        End If


        ' With no image GUID the image area is hidden instead of being left blank.
        If ImageGuid = String.Empty Then
            c.ImageVisible = False
        Else
            c.ImageUrl = ImageHelper.GetMobileImageUrl(ImageGuid)
        End If

        c.DateValue = DateTimeStamp

        Return c
    End Function

    Public Function toHtml()
        Dim Res As String = String.Empty

        Res = "<font face='Tahoma'>"

        Res &= String.Format("<h2>{0}</h2>", System.Net.WebUtility.HtmlEncode(Title))
        ' An empty description adds no h3 element at all.
        If Description <> String.Empty Then
            Res &= String.Format("<h3>{0}</h3>", System.Net.WebUtility.HtmlEncode(Description))
        End If

        ' Here the technician name and dollar amount form their own encoded line after the
        ' headings, rather than being appended to Description as in the list control.
        Dim details As String = Technician.Name
        If Dollars <> 0 AndAlso Dollars > 0 Then

            If details <> String.Empty Then details &= " • "
            details &= FormatCurrency(Dollars)
        End If

        If details <> String.Empty Then Res &= System.Net.WebUtility.HtmlEncode(details)

        If ImageGuid <> String.Empty Then
            ' The image URL is HTML-encoded because it sits inside a single-quoted attribute.
            Res &= String.Format("<br/><img src='{0}'></img>", System.Net.WebUtility.HtmlEncode(ImageHelper.GetMobileImageUrl(ImageGuid)))
        End If

        Return Res
    End Function
End Class
