' Holds one customer's record and a search-criteria wrapper around it. CustomerItem builds display
' text such as names, addresses and key/value pairs from its string fields, and takes part in
' service history through IServiceHistory, using a composite id of customer and location.
' PopulateData loads a fresh copy and its phone list through ShopManagement.Instance.
' CustomerSearchParameters keeps its criteria inside a private CustomerItem, so name values set on
' it are trimmed the same way.
Imports System.Web.Script.Serialization

''' <summary>
''' Details of a customer.
''' </summary>
<Serializable()>
Public Class CustomerItem
    Implements IServiceHistory

    Property CustomerID As String
    Property FullName As String
    Property Company As String
    ''' <summary>
    ''' Backing store for FirstName; constructors write it directly so the trimming setter is
    ''' bypassed for the empty default.
    ''' </summary>
    Private Property _FirstName As String
    ''' <summary>
    ''' The setter trims, so " Ann " is stored as "Ann"; assigning Nothing throws
    ''' NullReferenceException from Trim.
    ''' </summary>
    Property FirstName As String
        Get
            Return _FirstName
        End Get
        Set(value As String)
            _FirstName = value.Trim
        End Set
    End Property
    Private Property _LastName As String
    ''' <summary>
    ''' Trims on assignment like FirstName, with the same failure on Nothing.
    ''' </summary>
    Property LastName As String
        Get
            Return _LastName
        End Get
        Set(value As String)
            _LastName = value.Trim
        End Set
    End Property
    Property Address As String
    Property City As String
    Property State As String
    Property Zip As String
    Property Email As String

    <ExcludeFromApiResponse>
    Property Vehicles As List(Of VehicleItem)      'Not stored in database. Read and persisted through Customer Vehicle Plugin
    <ExcludeFromApiResponse>
    Property Phones As List(Of PhoneNumberItem)    'Detail item. Must be populated manually
    Property LocationID As String

    Property Note As String
    Property SpouseName As String
    ''' <summary>
    ''' A new GUID string per instance, exposed only through the UniqueID function and never taken
    ''' from the customer's data.
    ''' </summary>
    Private _UniqueID As String

    Public Function UniqueID() As String
        Return _UniqueID
    End Function

    <ExcludeFromApiResponse>
    Property ExtendedStats As CustomerExtendedStatsItem
    <ExcludeFromApiResponse>
    Property TimeLineList As List(Of TimeLineItem)

    ''' <summary>
    ''' Every string field starts as String.Empty, not Nothing, because ToString, IsValid and
    ''' GetServiceHistoryId compare or trim them without null checks.
    ''' </summary>
    Public Sub New()
        CustomerID = String.Empty
        FullName = String.Empty
        Company = String.Empty
        _FirstName = String.Empty
        _LastName = String.Empty
        Address = String.Empty
        City = String.Empty
        State = String.Empty
        Zip = String.Empty
        Email = String.Empty
        LocationID = String.Empty
        Note = String.Empty
        SpouseName = String.Empty
        _UniqueID = Guid.NewGuid.ToString
        ExtendedStats = Nothing
        TimeLineList = New List(Of TimeLineItem)
    End Sub

    Public Sub New(ByVal CustID As String)
        CustomerID = String.Empty
        FullName = String.Empty
        Company = String.Empty
        _FirstName = String.Empty
        _LastName = String.Empty
        Address = String.Empty
        City = String.Empty
        State = String.Empty
        Zip = String.Empty
        Email = String.Empty
        LocationID = String.Empty
        Note = String.Empty
        SpouseName = String.Empty
        _UniqueID = Guid.NewGuid.ToString
        ExtendedStats = Nothing
        TimeLineList = New List(Of TimeLineItem)

        CustomerID = CustID
    End Sub

    ''' <summary>
    ''' The parameter shadows the LocationID property, so Me. is needed to reach the property.
    ''' </summary>
    Public Sub New(ByVal CustID As String, ByVal LocationID As String)
        CustomerID = String.Empty
        FullName = String.Empty
        Company = String.Empty
        _FirstName = String.Empty
        _LastName = String.Empty
        Address = String.Empty
        City = String.Empty
        State = String.Empty
        Zip = String.Empty
        Email = String.Empty
        Me.LocationID = String.Empty
        Note = String.Empty
        SpouseName = String.Empty
        _UniqueID = Guid.NewGuid.ToString
        ExtendedStats = Nothing
        TimeLineList = New List(Of TimeLineItem)

        CustomerID = CustID
        Me.LocationID = LocationID
    End Sub

    ''' <summary>
    ''' Priority is FullName, then a name built from the parts when Company is empty, otherwise
    ''' Company. With FullName and Company empty, First "Ann" and Last "Lee" give "Lee, Ann", and
    ''' only one part present gives just that part.
    ''' </summary>
    Overrides Function ToString() As String
        If FullName <> String.Empty Then
            Return FullName
        ElseIf Company = String.Empty Then
            If FirstName = String.Empty Then
                ToString = LastName
            ElseIf LastName = String.Empty Then
                ToString = FirstName
            Else
                ToString = String.Format("{0}, {1}", LastName, FirstName)
            End If
        Else
            Return Company
        End If
    End Function

    ''' <summary>
    ''' FullName wins outright; otherwise the first and last names are joined by a space and " - "
    ''' plus Company is appended. First "Ann", Last "Lee", Company "Acme" give "Ann Lee - Acme", and
    ''' Company alone gives "Acme". All empty gives "".
    ''' </summary>
    Function GetCustomerCompany() As String
        GetCustomerCompany = String.Empty
        If FullName <> String.Empty Then : GetCustomerCompany = FullName
        Else
            If FirstName <> String.Empty AndAlso LastName <> String.Empty Then : GetCustomerCompany = FirstName & " " & LastName
            ElseIf FirstName <> String.Empty Then : GetCustomerCompany = FirstName
            ElseIf LastName <> String.Empty Then : GetCustomerCompany = LastName
            End If

            If Company <> String.Empty Then
                If GetCustomerCompany <> String.Empty Then : GetCustomerCompany &= " - "
                End If
                GetCustomerCompany &= Company
            End If
        End If
    End Function

    ''' <summary>
    ''' Each part adds its separator only when something is already written, so empty parts leave no
    ''' stray punctuation. Address "A", City "C", State "S", Zip "Z" give "A C, S Z", and State with
    ''' Zip alone give "S Z".
    ''' </summary>
    Function GetFullAddress() As String
        GetFullAddress = String.Empty
        GetFullAddress &= Address
        If City <> String.Empty Then
            If GetFullAddress <> String.Empty Then : GetFullAddress &= " "
            End If
            GetFullAddress &= City
        End If
        If State <> String.Empty Then
            If GetFullAddress <> String.Empty Then : GetFullAddress &= ", "
            End If
            GetFullAddress &= State
        End If
        If Zip <> String.Empty Then
            If GetFullAddress <> String.Empty Then : GetFullAddress &= " "
            End If
            GetFullAddress &= Zip
        End If
    End Function

    Function toNameKeyValuePair() As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(CustomerID, GetCustomerCompany)
    End Function

    Function toNameAddressKeyValuePair() As KeyValuePair(Of String, String)
        ' Adds a single space even when the address is empty, so the value may end in a trailing
        ' space.
        Return New KeyValuePair(Of String, String)(CustomerID, GetCustomerCompany & " " & GetFullAddress)
    End Function

    ''' <summary>
    ''' LocationID is trimmed only for the emptiness test, so stored whitespace stays in the id.
    ''' CustomerID "7" with LocationID "L2" gives "7|L2", and an empty location gives "7".
    ''' </summary>
    Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        If LocationID.Trim = String.Empty Then
            GetServiceHistoryId = CustomerID
        Else
            GetServiceHistoryId = CustomerID & "|" & LocationID
        End If
    End Function

    ''' <summary>
    ''' Only CustomerID is set; LocationID is left as it was, so the id read back may still carry a
    ''' "|location" suffix.
    ''' </summary>
    Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        CustomerID = Id
    End Sub

    <ExcludeFromApiResponse>
    ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Customer
        End Get
    End Property

    ''' <summary>
    ''' Two customers are equal when their service-history ids match, whatever their other fields
    ''' hold. The type check runs first, so the late-bound GetServiceHistoryId call only reaches
    ''' another CustomerItem.
    ''' </summary>
    Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        Else
            Return ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId()
        End If
    End Function

    ''' <summary>
    ''' Compares the full JSON serialization of both objects, so any difference in a serialized
    ''' field makes them unequal even when Equals is True.
    ''' </summary>
    Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        Else
            Return (JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me))
        End If
    End Function

    ''' <summary>
    ''' Returns the instance loaded by ShopManagement rather than Me, or Nothing when the lookup
    ''' returns Nothing, in which case phones are not fetched.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Dim Item As CustomerItem = ShopManagement.Instance.GetCustomer(Me)
        If Not Item Is Nothing Then
            Item.Phones = ShopManagement.Instance.GetCustomerPhones(Me)
            ' Clears each phone's Customer reference so the returned item carries no link back
            ' from its phones.
            If Not Item.Phones Is Nothing Then Item.Phones.ForEach(Sub(x) x.Customer = Nothing)     'Putting this here will break to storing phone numbers in the cloud customer
        End If
        Return Item
    End Function

    Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim _IsValid As String = String.Empty

        ' Valid when any one of FullName, FirstName, LastName or Address has non-blank text.
        ' Company alone does not count. The result is "" when valid, otherwise the message.
        If FullName.Trim = String.Empty AndAlso FirstName.Trim = String.Empty AndAlso LastName.Trim = String.Empty AndAlso Address.Trim = String.Empty Then _IsValid = "Name or Address must not be blank"

        Return _IsValid.Trim
    End Function

    Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of CustomerItem)(Me, IsPopulated)
    End Function

    'keyvaluepair
    Public Function toKeyValuePair() As KeyValuePair(Of String, String)
        ' Gives the same pair as toNameKeyValuePair.
        Return New KeyValuePair(Of String, String)(CustomerID, GetCustomerCompany)
    End Function

End Class

''' <summary>
''' Search criteria whose id, name, company and email properties read and write straight through to
''' the wrapped Customer, which the constructor creates so those properties never meet Nothing.
''' </summary>
Public Class CustomerSearchParameters
    Sub New()
        PhoneNumber = ""
        UseAllLocations = False
        Customer = New CustomerItem
    End Sub

    Property CustomerId As String
        Set(value As String)
            Customer.CustomerID = value
        End Set
        Get
            Return Customer.CustomerID
        End Get
    End Property
    Property FirstName As String
        Set(value As String)
            Customer.FirstName = value
        End Set
        Get
            Return Customer.FirstName
        End Get
    End Property
    Property LastName As String
        Set(value As String)
            Customer.LastName = value
        End Set
        Get
            Return Customer.LastName
        End Get
    End Property
    Property Company As String
        Set(value As String)
            Customer.Company = value
        End Set
        Get
            Return Customer.Company
        End Get
    End Property
    Property Email As String
        Set(value As String)
            Customer.Email = value
        End Set
        Get
            Return Customer.Email
        End Get
    End Property
    ''' <summary>
    ''' Held here and not on the customer; it starts as "".
    ''' </summary>
    Property PhoneNumber As String
    Property UseAllLocations As Boolean

    Friend Property Customer As CustomerItem
End Class
