''' <summary>
''' Carries search filters for inspections: a Guid, customer and vehicle IDs, a date range, a
''' location scope and a sort order that defaults to GROUP. CustomerId and VehicleId live inside the
''' Friend Customer and Vehicle objects. The date-string methods turn unset or very early dates into
''' empty strings.
''' </summary>
Public Class InspectionSearchParameters
    Public Enum SortOrder
        REDTOGREEN
        GREENTORED
        GROUP
    End Enum

    Public Property InspectionGuid As Guid
    Public Property CustomerId As String
        Get
            Return Customer.CustomerID
        End Get
        Set(value As String)
            Customer.CustomerID = value
        End Set
    End Property
    Public Property VehicleId As String
        Get
            Return Vehicle.VehicleID
        End Get
        Set(value As String)
            Vehicle.VehicleID = value
        End Set
    End Property
    Public Property StartDate As Date
    Public Property EndDate As Date
    ''' <summary>
    ''' Replacing Customer or Vehicle also changes what CustomerId and VehicleId return, because
    ''' those properties read and write through these objects.
    ''' </summary>
    Friend Property Customer As New CustomerItem
    Friend Property Vehicle As New VehicleItem
    Public Function StartDateString() As String
        ' Nothing for a Date is DateTime.MinValue, so an unset StartDate, or any date before
        ' 1/1/1901 such as 3/5/1890, yields an empty string.
        If StartDate <> Nothing AndAlso StartDate >= CDate("1/1/1901") Then
            Return StartDate.ToShortDateString
        End If
        Return String.Empty
    End Function
    Public Function EndDateString() As String
        ' Same rule as StartDateString, applied to EndDate.
        If EndDate <> Nothing AndAlso EndDate >= CDate("1/1/1901") Then
            Return EndDate.ToShortDateString
        End If
        Return String.Empty
    End Function
    Public Property UseAllLocations As Boolean = False
    Public Property InspectionSortOrder As SortOrder = SortOrder.GROUP
End Class
