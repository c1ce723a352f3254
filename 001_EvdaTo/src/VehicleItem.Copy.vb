''' <summary>
''' Models a vehicle record used in service history. Its setters normalize input: make and model are
''' trimmed, the image key is upper-cased, and two-digit years are expanded. Its formatters build
''' "year make model" text with optional unit, VIN and license details. For service history, a
''' vehicle is identified by VehicleID, joined to LocationID with a pipe when a location is set;
''' Equals compares that id, while DetailEquals compares full JSON serializations. PopulateData
''' loads the stored copy through ShopManagement and attaches recommendations, and
''' VehicleSearchParameters passes its search fields through to an inner CustomerItem and
''' VehicleItem.
''' </summary>
<Serializable> Public Class VehicleItem
    Implements IServiceHistory
    Public Property VehicleID As String = String.Empty
    <ExcludeFromApiResponse> Public Property Customer As CustomerItem = New CustomerItem
    Private Property _Make As String = String.Empty
    Public Property Make As String
        Get
            Return _Make
        End Get
        Set(ByVal value As String)
            ' Trim is called on the incoming value, so assigning Nothing throws; stored text never
            ' has leading or trailing whitespace.
            _Make = value.Trim
        End Set
    End Property
    Private Property _Model As String = String.Empty
    Public Property Model As String
        Get
            Return _Model
        End Get
        Set(ByVal value As String)
            _Model = value.Trim
        End Set
    End Property
    Public Property License As String = String.Empty
    Public Property LicenseState As String = String.Empty
    Public Property VIN As String = String.Empty
    Public Property ExteriorColor As String = String.Empty
    Public Property Transmission As String = String.Empty
    Public Property Engine As String = String.Empty
    Public Property BodyStyle As String = String.Empty
    Public Property UnitNumber As String = String.Empty
    Private Property _ImageUnique As String = String.Empty
    Public Property ImageUnique As String
        Get
            Return _ImageUnique.ToUpper
        End Get
        Set(ByVal value As String)
            _ImageUnique = value.ToUpper
        End Set
    End Property
    Public Property Note As String = String.Empty
    Public Property LocationID As String = String.Empty
    <ExcludeFromApiResponse> Public Property Recommendations As New List(Of RecommendationItem)
    Private _Year As String = String.Empty
    Public Property Year As String
        Get
            Return _Year
        End Get
        Set(ByVal value As String)
            ' Non-digits are stripped first, then only a two-digit result gets a century: 30–99
            ' become 19xx and 00–29 become 20xx. For example, "'87" becomes "87" and then "1987",
            ' "05" becomes "2005", and "2015" is left as is.
            _Year = Utilities.RemoveNonNumeric(value)
            If _Year.Length = 2 And IsNumeric(_Year) Then
                If CInt(_Year) >= 30 And CInt(_Year) <= 99 Then
                    _Year = "19" & _Year
                Else
                    _Year = "20" & _Year
                End If
            End If
        End Set
    End Property
    Public Sub New()
    End Sub
    Public Sub New(ByVal VehicleID As String)
        Me.VehicleID = VehicleID
    End Sub
    Public Sub New(ByVal VehicleID As String, ByVal LocationID As String)
        Me.VehicleID = VehicleID
        Me.LocationID = LocationID
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("{0} {1} {2}", Year, Make, Model)
    End Function
    Public Overloads Function ToString(ByVal IncludeUnit As Boolean, ByVal IncludeVin As Boolean, ByVal IncludeLicense As Boolean) As String
        Dim ReturnString As String = String.Format("{0} {1} {2}", Year, Make, Model)
        ReturnString += AdditionalDetailsString(IncludeUnit, IncludeVin, IncludeLicense)
        Return ReturnString
    End Function
    Public Function AdditionalDetailsString(ByVal IncludeUnit As Boolean, ByVal IncludeVin As Boolean, ByVal IncludeLicense As Boolean) As String
        Dim ReturnString As String = String.Empty
        ' Each detail is appended only when its flag is set and its value is non-empty, and each
        ' starts with a space so it follows the base text. For example, unit "12", empty VIN and
        ' license "ABC" with all flags set give " #12 License:ABC".
        If IncludeUnit Then If UnitNumber <> String.Empty Then ReturnString &= " #" & UnitNumber
        If IncludeVin Then If VIN <> String.Empty Then ReturnString &= " VIN:" & VIN
        If IncludeLicense Then If License <> String.Empty Then ReturnString &= " License:" & License
        Return ReturnString
    End Function
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        ' A whitespace-only location counts as absent. For example, VehicleID "V1" with LocationID
        ' "L2" gives "V1|L2", and with a blank location just "V1".
        If LocationID.Trim = String.Empty Then Return VehicleID
        Return VehicleID & "|" & LocationID
    End Function

    Public Sub SetServiceHistoryId(ByVal Id As String) Implements IServiceHistory.SetServiceHistoryId
        ' The whole id is stored in VehicleID; a pipe-joined id is not split back into vehicle and
        ' location.
        VehicleID = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Vehicle
        End Get
    End Property

    Public Overrides Function Equals(ByVal ServiceHistoryItem As Object) As Boolean
        ' An exact runtime type match is required, so an instance of a derived type is never
        ' equal.
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then Return False
        ' GetServiceHistoryId is called late-bound on the Object argument, after the type check
        ' above.
        Return ServiceHistoryItem.GetServiceHistoryId = Me.GetServiceHistoryId
    End Function

    Public Function DetailEquals(ByVal ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then Return False
        ' Two vehicles match only when the JSON text of both is identical, so any serialized
        ' property that differs makes this False.
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        ' Nothing is returned when the lookup finds no vehicle. Recommendations are fetched using
        ' this instance, not the loaded copy.
        Dim RetVal As VehicleItem = ShopManagement.Instance.GetVehicle(Me)
        If Not RetVal Is Nothing Then
            RetVal.Recommendations = ShopManagement.Instance.GetRecommendations(Me)
        End If
        Return RetVal
    End Function

    Public Function IsValid(ByVal IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim RetVal As String = String.Empty
        ' The vehicle fails only when VIN, License and Make are all blank; an empty result means
        ' it is valid.
        If VIN.Trim = String.Empty AndAlso License.Trim = String.Empty AndAlso Make.Trim = String.Empty Then
            RetVal = "VIN or License or Make must not be blank"
        End If
        Return RetVal.Trim
    End Function

    Public Function Clone(ByVal IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of VehicleItem)(Me, IsPopulated)
    End Function
    Public Function toKeyValuePair() As KeyValuePair(Of String, String)
        ' The key is VehicleID and the value is the plain year-make-model text.
        Return New KeyValuePair(Of String, String)(VehicleID, ToString)
    End Function
End Class
Public Class VehicleSearchParameters
    Public Property CustomerId As String
        Get
            ' These pass-through properties read and write the inner objects directly, so the
            ' search criteria live on a CustomerItem and a VehicleItem.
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
    Public Property UseAllLocations As Boolean = False
    ''' <summary>
    ''' Both inner objects are created at construction, so the pass-through properties have an
    ''' object to work on unless one is replaced with Nothing.
    ''' </summary>
    Friend Property Customer As New CustomerItem
    Friend Property Vehicle As New VehicleItem
End Class
