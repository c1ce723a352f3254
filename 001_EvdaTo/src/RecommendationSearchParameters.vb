''' <summary>
''' Holds the filters for a recommendation search: a date range, a flag for searching all locations,
''' and IDs and text that are stored on internal customer, vehicle, recommendation and category
''' objects rather than on this class. Each public ID or text property reads and writes a field of
''' one of those objects. The objects are created along with the instance, so any wrapper can be set
''' or read right away. The date-string methods turn unset dates into empty strings.
''' </summary>
Public Class RecommendationSearchParameters


    Public Sub New()

    End Sub

    Public Property StartDate As Date
    Public Property EndDate As Date
    Public Property UseAllLocations As Boolean = False

    Public Function StartDateString() As String
        ' The string converts to a Date for the comparison. An unassigned Date is 1/1/0001, which
        ' is below this cutoff, so it gives String.Empty instead of a date text.
        If StartDate >= "1/1/1901" Then
            Return StartDate.ToShortDateString
        End If

        Return String.Empty
    End Function

    Public Function EndDateString() As String
        ' Uses the same cutoff as StartDateString, so an EndDate left at its default gives an
        ' empty string.
        If EndDate >= "1/1/1901" Then
            Return EndDate.ToShortDateString
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Created together with the instance; RecommendationId and RecommendText hold no value of
    ''' their own and go through this object.
    ''' </summary>
    Friend Property Recommendation As New RecommendationItem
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

    Public Property RecommendationId As String
        Get
            Return Recommendation.RecommendationID
        End Get
        Set(value As String)
            Recommendation.RecommendationID = value
        End Set
    End Property

    Public Property CategoryId As String
        Get
            Return Category.CategoryID
        End Get
        Set(value As String)
            Category.CategoryID = value
        End Set
    End Property

    Public Property CategoryDescription As String
        Get
            Return Category.Category
        End Get
        Set(value As String)
            Category.Category = value
        End Set
    End Property

    Public Property RecommendText As String
        Get
            Return Recommendation.RecommendText
        End Get
        Set(value As String)
            Recommendation.RecommendText = value
        End Set
    End Property


    ''' <summary>
    ''' These objects hold the values behind CustomerId, VehicleId, CategoryId and
    ''' CategoryDescription; replacing one also changes what those properties return.
    ''' </summary>
    Friend Property Customer As New CustomerItem
    Friend Property Vehicle As New VehicleItem
    Friend Property Category As New CategoryItem

End Class
