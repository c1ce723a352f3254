''' <summary>
''' Represents a vehicle in the system
''' </summary>
<Serializable()>
Public Class VehicleItem
    Implements IServiceHistory
    Sub New()

    End Sub
    ''' <summary>
    ''' Sets only the identifier; all other fields keep their empty-string or new-object defaults.
    ''' </summary>
    Sub New(VehicleID As String)
        Me.VehicleID = VehicleID
    End Sub

    ''' <summary>
    ''' Supplying LocationID makes GetServiceHistoryId return the composite "VehicleID|LocationID"
    ''' form instead of the bare VehicleID.
    ''' </summary>
    Sub New(VehicleID As String, LocationID As String)
        Me.VehicleID = VehicleID
        Me.LocationID = LocationID
    End Sub

    ''' <summary>
    ''' unique identifier
    ''' </summary>
    Public Property VehicleID As String = String.Empty
    ''' <summary>
    ''' customer/owner
    ''' </summary>
    <ExcludeFromApiResponse>
    Public Property Customer As CustomerItem = New CustomerItem
    Private Property _Make As String = String.Empty
    ''' <summary>
    ''' Surrounding whitespace is removed on assignment, so ToString output and DetailEquals
    ''' comparisons are not affected by padded input.
    ''' </summary>
    Public Property Make() As String
        Get
            Return _Make
        End Get
        Set(ByVal value As String)
            _Make = value.Trim()
        End Set
    End Property
    Private Property _Model As String = String.Empty
    Public Property Model() As String
        Get
            Return _Model
        End Get
        Set(ByVal value As String)
            _Model = value.Trim()
        End Set
    End Property
    ''' <summary>
    ''' 4 digit
    ''' </summary>
    Public Property License As String = String.Empty
    Public Property LicenseState As String = String.Empty
    Public Property VIN As String = String.Empty
    Public Property ExteriorColor As String = String.Empty
    ''' <summary>
    ''' Automatic, manual
    ''' </summary>
    Public Property Transmission As String = String.Empty
    ''' <summary>
    ''' 4, 6, 8, boxer, rotary
    ''' </summary>
    Public Property Engine As String = String.Empty
    ''' <summary>
    ''' Coupe, van, truck, 
    ''' </summary>
    Public Property BodyStyle As String = String.Empty
    ''' <summary>
    ''' user custom unit number
    ''' </summary>
    Public Property UnitNumber As String = String.Empty
    ''' <summary>
    ''' Backing store for ImageUnique, which upper-cases the value both when it is stored and when
    ''' it is read.
    ''' </summary>
    Private Property _ImageUnique As String = String.Empty
    ''' <summary>
    ''' Unique identifier of vehicle image(in account with VehicleID|LocationID) 4 digit string timestamp + 4 ints per minute on upload
    ''' </summary>
    Public Property ImageUnique As String
        Get
            Return _ImageUnique.ToUpper()
        End Get
        Set(value As String)
            _ImageUnique = value.ToUpper()
        End Set
    End Property
    Public Property Note As String = String.Empty
    ''' <summary>
    ''' Place vehicle is currently stored
    ''' </summary>
    Public Property LocationID As String = String.Empty
    <ExcludeFromApiResponse>
    Public Property Recommendations As List(Of RecommendationItem) = New List(Of RecommendationItem)
    Private _Year As String = String.Empty
    ''' <summary>
    ''' Two-digit years are expanded to four digits, and any other length is kept as entered.
    ''' </summary>
    Public Property Year As String
        Get
            Return _Year
        End Get
        Set(value As String)
            _Year = Utilities.RemoveNonNumeric(value)
            ' Only a two-character numeric result is expanded: "85" becomes "1985", "05" becomes
            ' "2005", and "29" becomes "2029" because 29 falls below the 30 cutoff.
            If _Year.Length = 2 And IsNumeric(_Year) Then
                If CInt(_Year) >= 30 And CInt(_Year) <= 99 Then
                    _Year = "19" & _Year
                Else
                    _Year = "20" & _Year
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins the parts with single spaces, for example "2005 Honda Civic"; blank parts still leave
    ''' their separating spaces.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Year} {Make} {Model}"
    End Function
    Public Overloads Function ToString(IncludeUnit As Boolean, IncludeVin As Boolean, IncludeLicense As Boolean) As String
        Dim Details = $"{Year} {Make} {Model}"
        Details &= AdditionalDetailsString(IncludeUnit, IncludeVin, IncludeLicense)
        Return Details
    End Function
    ''' <summary>
    ''' Each part is added only when its flag is set and its value is not empty, and each starts
    ''' with a space so it can be appended directly; UnitNumber "12" and VIN "ABC" with both flags
    ''' set gives " #12 VIN:ABC".
    ''' </summary>
    Public Function AdditionalDetailsString(IncludeUnit As Boolean, IncludeVin As Boolean, IncludeLicense As Boolean) As String
        Dim Details = String.Empty
        If IncludeUnit Then
            If UnitNumber <> String.Empty Then
                Details &= " #" & UnitNumber
            End If
        End If
        If IncludeVin Then
            If VIN <> String.Empty Then
                Details &= " VIN:" & VIN
            End If
        End If
        If IncludeLicense Then
            If License <> String.Empty Then
                Details &= " License:" & License
            End If
        End If
        Return Details
    End Function
    ''' <summary>
    ''' VehicleID "V1" with a blank LocationID gives "V1", and with LocationID "L2" gives "V1|L2";
    ''' Equals relies on this id.
    ''' </summary>
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        If LocationID.Trim = String.Empty Then
            Return VehicleID
        Else
            Return VehicleID & "|" & LocationID
        End If
    End Function
    ''' <summary>
    ''' The whole id is assigned to VehicleID as is, and LocationID is not touched.
    ''' </summary>
    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        VehicleID = Id
    End Sub
    ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Vehicle
        End Get
    End Property
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing Then
            Return False
        End If
        ' Requires the exact same runtime type, so a subclass instance is never equal to a base
        ' instance.
        If Me.GetType() IsNot ServiceHistoryItem.GetType() Then
            Return False
        End If
        ' Identity is the composite service-history id alone, so two items with the same VehicleID
        ' and LocationID are equal even when Make, VIN or other details differ; the call on Object
        ' is resolved at run time.
        Return ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId()
    End Function
    ''' <summary>
    ''' Unlike Equals, this compares every serialized property by serializing both objects to JSON
    ''' and comparing the text.
    ''' </summary>
    Public Overloads Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing Then
            Return False
        End If
        If Me.GetType() IsNot ServiceHistoryItem.GetType() Then
            Return False
        End If
        Dim OtherSerialized = JsonHelper.Serialize(ServiceHistoryItem)
        Dim MySerialized = JsonHelper.Serialize(Me)
        Return OtherSerialized = MySerialized
    End Function
    ''' <summary>
    ''' Returns the stored vehicle fetched through ShopManagement rather than filling in Me, and
    ''' returns Nothing when no vehicle is found.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Dim Output = ShopManagement.Instance.GetVehicle(Me)
        If Output Is Nothing Then
            Return Nothing
        End If
        ' Recommendations are loaded in a separate call and attached to the fetched copy.
        Output.Recommendations = ShopManagement.Instance.GetRecommendations(Me)
        Return Output
    End Function
    ''' <summary>
    ''' An empty string means valid, and otherwise the text is the error message.
    ''' </summary>
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim Output = String.Empty
        ' One non-blank value among VIN, License and Make is enough to pass.
        If VIN.Trim = String.Empty AndAlso License.Trim = String.Empty AndAlso Make.Trim = String.Empty Then
            Output = "VIN or License or Make must not be blank"
        End If
        Return Output.Trim
    End Function
    ''' <summary>
    ''' Copying is delegated to ServiceHistoryUtilities, which receives IsPopulated as given.
    ''' </summary>
    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Me, IsPopulated)
    End Function
    ''' <summary>
    ''' Created specifically for vehicle multi-select local inventory search. Do generic elsewhere
    ''' </summary>
    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' The key is VehicleID, and the value is the "Year Make Model" text from the ToString
        ' override.
        Return New KeyValuePair(Of String, String)(VehicleID, ToString)

    End Function
End Class
''' <summary>
''' Used for searching vehicles by cutomer name, vehicle info, vin, and/or licence
''' </summary>
Public Class VehicleSearchParameters
    ''' <summary>
    ''' Each public property here reads and writes through the inner Customer or Vehicle object, so
    ''' the search criteria are carried in the same item types used elsewhere.
    ''' </summary>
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
    Public Property License As String
        Get
            Return Vehicle.License
        End Get
        Set(value As String)
            Vehicle.License = value
        End Set
    End Property
    Public Property VIN As String
        Get
            Return Vehicle.VIN
        End Get
        Set(value As String)
            Vehicle.VIN = value
        End Set
    End Property
    ''' <summary>
    ''' False by default, so a new parameter set starts with this option turned off.
    ''' </summary>
    Public Property UseAllLocations As Boolean = False

    ''' <summary>
    ''' Friend, so only code in the same assembly can reach the underlying items; each parameter set
    ''' creates its own instances.
    ''' </summary>
    Friend Property Customer As New CustomerItem
    Friend Property Vehicle As New VehicleItem
End Class
