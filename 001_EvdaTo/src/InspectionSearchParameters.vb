''' <summary>
''' Criteria for searching inspections by customer, vehicle, date range and location scope, plus the
''' order of results. The customer and vehicle ids are stored inside internal CustomerItem and
''' VehicleItem objects. The date helpers return empty text for dates that are unset or very early.
''' </summary>
Public Class InspectionSearchParameters
    Public Enum SortOrder
        REDTOGREEN = 0
        GREENTORED = 1
        GROUP = 2
    End Enum
    Public Property InspectionGuid() As Guid
    ''' <summary>
    ''' Reads and writes pass through the Customer object, which is created with the instance, so
    ''' setting the id never reaches Nothing.
    ''' </summary>
    Public Property CustomerId() As String
        Get
            Return Customer.CustomerID
        End Get
        Set(ByVal value As String)
            _Customer.CustomerID = value
        End Set
    End Property
    Public Property VehicleId() As String
        Get
            Return Vehicle.VehicleID
        End Get
        Set(ByVal value As String)
            _Vehicle.VehicleID = value
        End Set
    End Property

    Public Property StartDate As Date
    Public Property EndDate As Date

    Friend Property Customer As New CustomerItem
    Friend Property Vehicle As New VehicleItem

    ''' <summary>
    ''' A default Date, which is 1/1/0001, fails both tests and yields an empty string, and any date
    ''' before 1/1/1901 does the same; later dates are returned as short dates in the current
    ''' culture.
    ''' </summary>
    Public Function StartDateString() As String
        If StartDate <> Nothing AndAlso StartDate >= CDate("1/1/1901") Then
            Return StartDate.ToShortDateString
        End If
        Return String.Empty
    End Function


    Public Function EndDateString() As String
        If EndDate <> Nothing AndAlso EndDate >= CDate("1/1/1901") Then
            Return EndDate.ToShortDateString
        End If
        Return String.Empty
    End Function

    Public Property UseAllLocations As Boolean = False
    ''' <summary>
    ''' Results use GROUP ordering unless the caller picks one of the color orders.
    ''' </summary>
    Public Property InspectionSortOrder As SortOrder = SortOrder.GROUP

End Class
