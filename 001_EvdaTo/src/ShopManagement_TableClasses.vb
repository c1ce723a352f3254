' Holds the customer and employee records that take part in service history, plus search-parameter
' objects that fill an inner item. Each record builds its service-history id from its own ID,
' adding "|" and LocationID when a location is set. Equals compares only those ids, DetailEquals
' compares JSON serializations, and Clone hands off to ServiceHistoryUtilities.
' CustomerItem.PopulateData loads a fresh record through ShopManagement.Instance, while
' EmployeeItem returns itself. The search-parameter classes pass their name and id properties
' through to an item built in their constructor, so that item carries the criteria.
Imports System.Data.SqlClient

<Serializable()>
Public Class CustomerItem
    Implements IServiceHistory
    Public Property CustomerID As String
    Public Property FullName As String
    Public Property Company As String
    ''' <summary>
    ''' Backing store for FirstName, so the public setter can trim each assigned value; the
    ''' constructors write it directly to start from an empty string.
    ''' </summary>
    Private Property _FirstName As String
    Public Property FirstName As String
        Set(ByVal value As String)
            ' Trimming here means every stored first name, including those set through
            ' CustomerSearchParameters, has no outer spaces; a Nothing value cannot be assigned
            ' because Trim is called on it.
            _FirstName = value.Trim
        End Set
        Get
            Return _FirstName
        End Get
    End Property
    Private Property _LastName As String
    Public Property LastName As String
        Set(ByVal value As String)
            _LastName = value.Trim
        End Set
        Get
            Return _LastName
        End Get
    End Property
    Public Property Address As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Email As String
    <ExcludeFromAPIResponse>
    Public Property Vehicles As List(Of VehicleItem)
    <ExcludeFromAPIResponse>
    Public Property Phones As List(Of PhoneNumberItem)
    Public Property LocationID As String
    Public Property Note As String
    Public Property SpouseName As String
    ''' <summary>
    ''' Set once per instance from a new Guid, so two objects loaded for the same customer still
    ''' differ here; it plays no part in Equals.
    ''' </summary>
    Private _UniqueID As String
    Public Function UniqueID() As String
        Return _UniqueID
    End Function
    <ExcludeFromAPIResponse>
    Public Property ExtendedStats As CustomerExtendedStatsItem
    <ExcludeFromAPIResponse>
    Public Property TimeLineList As List(Of TimeLineItem)

    ''' <summary>
    ''' Every string starts as String.Empty rather than Nothing, because ToString,
    ''' GetServiceHistoryId and IsValid compare or trim these fields directly.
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

    Public Sub New(CustID As String)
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
    ''' Me.LocationID is needed in this overload because the parameter has the same name; a bare
    ''' LocationID would assign the parameter, not the property.
    ''' </summary>
    Public Sub New(CustID As String, LocationID As String)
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
    ''' Picks the first non-empty choice: FullName, then Company, then a last-first name. For
    ''' example, with FullName and Company empty, FirstName "Ann" and LastName "Lee" give "Lee,
    ''' Ann"; with only LastName set it returns "Lee".
    ''' </summary>
    Public Overrides Function ToString() As String
        If FullName <> String.Empty Then
            Return FullName
        Else
            If Company = String.Empty Then
                If FirstName = String.Empty Then
                    Return LastName
                Else
                    If LastName = String.Empty Then
                        Return FirstName
                    Else
                        Return (String.Format("{0}, {1}", LastName, FirstName))
                    End If
                End If
            Else
                Return Company
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike ToString, this puts the first name first and joins Company rather than choosing it.
    ''' FirstName "Ann", LastName "Lee", Company "Acme" give "Ann Lee - Acme"; with no names set it
    ''' gives just "Acme". A non-empty FullName wins alone and drops Company.
    ''' </summary>
    Public Function GetCustomerCompany() As String
        Dim Output As String = String.Empty

        If FullName <> String.Empty Then
            Output = FullName
        Else
            If FirstName <> String.Empty AndAlso LastName <> String.Empty Then
                Output = FirstName & " " & LastName
            ElseIf FirstName <> String.Empty Then
                Output = FirstName
            ElseIf LastName <> String.Empty Then
                Output = LastName
            End If
            If Company <> String.Empty Then
                If Output <> String.Empty Then Output &= " - "
                Output &= Company
            End If
        End If

        Return Output
    End Function

    ''' <summary>
    ''' Adds each separator only when something already precedes it, so empty parts leave no stray
    ''' punctuation. "12 Main", "Springfield", "IL", "62701" give "12 Main Springfield, IL 62701";
    ''' with Address and City empty the result is "IL 62701".
    ''' </summary>
    Public Function GetFullAddress() As String

        Dim Output As String = String.Empty

        Output &= Address

        If City <> String.Empty Then
            If Output <> String.Empty Then Output &= " "
            Output &= City
        End If
        If State <> String.Empty Then
            If Output <> String.Empty Then Output &= ", "
            Output &= State
        End If
        If Zip <> String.Empty Then
            If Output <> String.Empty Then Output &= " "
            Output &= Zip
        End If

        Return Output

    End Function

    Public Function toNameKeyValuePair() As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(CustomerID, GetCustomerCompany)
    End Function

    Public Function toNameAddressKeyValuePair() As KeyValuePair(Of String, String)
        ' Joins with a single space even when one side is empty, so a customer with no address
        ' yields a trailing space.
        Return New KeyValuePair(Of String, String)(CustomerID, GetCustomerCompany() & " " & GetFullAddress)
    End Function

    ''' <summary>
    ''' CustomerID "C100" with LocationID "L2" gives "C100|L2"; a blank or all-space LocationID
    ''' gives "C100". Unlike EmployeeItem, nothing is uppercased here, so case differences make the
    ''' ids differ.
    ''' </summary>
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        If LocationID.Trim = String.Empty Then
            Return CustomerID
        Else
            Return CustomerID & "|" & LocationID
        End If
    End Function

    ''' <summary>
    ''' Writes only CustomerID; LocationID is left as it is, so the id read back through
    ''' GetServiceHistoryId may still carry a "|location" suffix.
    ''' </summary>
    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        CustomerID = Id
    End Sub
    <ExcludeFromAPIResponse>
    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Customer
        End Get
    End Property

    ''' <summary>
    ''' Objects of different runtime types are never equal. Two customers with the same id but
    ''' different names or addresses are equal here; use DetailEquals to tell them apart.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals

        If ServiceHistoryItem Is Nothing OrElse Me.GetType() IsNot ServiceHistoryItem.GetType Then Return False
        Return ServiceHistoryItem.GetServiceHistoryId = Me.GetServiceHistoryId

    End Function

    ''' <summary>
    ''' Equal only when both objects serialize to identical JSON, so any serialized difference,
    ''' including property values the id ignores, makes them unequal.
    ''' </summary>
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType() IsNot ServiceHistoryItem.GetType Then Return False

        Dim OtherJson As String = JsonHelper.Serialize(ServiceHistoryItem)
        Dim ThisJson As String = JsonHelper.Serialize(Me)

        Return OtherJson = ThisJson
    End Function

    ''' <summary>
    ''' Returns the record loaded by ShopManagement rather than filling this instance, which
    ''' stays unchanged, or Nothing when the customer is not found.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        ' The lookup and the phone query below both take Me, so the search uses this instance's
        ' fields, not the returned record's.
        Dim Output As CustomerItem = ShopManagement.Instance.GetCustomer(Me)
        If Output Is Nothing Then
            Return Nothing
        End If
        Output.Phones = ShopManagement.Instance.GetCustomerPhones(Me)
        If (Not (Output.Phones Is Nothing)) Then
            ' Each loaded phone's Customer reference is cleared, so the returned phones do not
            ' point back at a customer object.
            Output.Phones.ForEach(Sub(x) x.Customer = Nothing)
        End If
        Return Output
    End Function

    ''' <summary>
    ''' Returns an empty string when valid, otherwise the message. One non-blank value among
    ''' FullName, FirstName, LastName or Address is enough, while a Company alone does not pass.
    ''' </summary>
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim ErrorString As String = String.Empty
        If FullName.Trim = String.Empty _
            AndAlso FirstName.Trim = String.Empty _
            AndAlso LastName.Trim = String.Empty _
            AndAlso Address.Trim = String.Empty Then

            ErrorString = "Name or Address must not be blank"

        End If
        Return ErrorString.Trim
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        ' IsPopulated is passed straight to the shared cloning helper; this class adds no copying
        ' logic of its own.
        Return ServiceHistoryUtilities.CloneServiceHistory(Of CustomerItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' Yields the same pair as toNameKeyValuePair: the raw CustomerID with the name-and-company
        ' text.
        Return New KeyValuePair(Of String, String)(CustomerID, GetCustomerCompany)
    End Function

End Class

Public Class CustomerSearchParameters
    ''' <summary>
    ''' The inner item is created here so every pass-through property below can read and write it at
    ''' once, without a Nothing check.
    ''' </summary>
    Public Sub New()
        Customer = New CustomerItem
    End Sub
    Public Property CustomerId As String
        Get
            Return Customer.CustomerID
        End Get
        Set(value As String)
            Customer.CustomerID = value
        End Set
    End Property
    Public Property FirstName As String
        Get
            Return Customer.FirstName
        End Get
        Set(value As String)
            ' Goes through CustomerItem.FirstName, so the search value is trimmed as it is stored.
            Customer.FirstName = value
        End Set
    End Property
    Public Property LastName As String
        Get
            Return Customer.LastName
        End Get
        Set(value As String)
            Customer.LastName = value
        End Set
    End Property
    Public Property Company As String
        Get
            Return Customer.Company
        End Get
        Set(value As String)
            Customer.Company = value
        End Set
    End Property
    Public Property Email As String
        Get
            Return Customer.Email
        End Get
        Set(value As String)
            Customer.Email = value
        End Set
    End Property

    ''' <summary>
    ''' PhoneNumber and UseAllLocations are kept on this object itself, not on the inner
    ''' CustomerItem.
    ''' </summary>
    Public Property PhoneNumber As String = ""
    Public Property UseAllLocations As Boolean = False
    ''' <summary>
    ''' Friend, so only code in this assembly reads the assembled item; the public properties above
    ''' are the only outside way to fill it.
    ''' </summary>
    Friend Property Customer As CustomerItem
End Class

<Serializable()>
Public Class EmployeeItem
    Implements IServiceHistory

    ''' <summary>
    ''' As with CustomerItem, strings start empty because GetServiceHistoryId trims and uppercases
    ''' them; EmployeeType starts as Unknown.
    ''' </summary>
    Public Sub New()
        EmployeeID = String.Empty
        LastName = String.Empty
        FirstName = String.Empty
        Name = String.Empty
        LocationID = String.Empty
        EmployeeType = EmployeeTypes.Unknown
        _UniqueID = Guid.NewGuid.ToString
    End Sub

    Public Sub New(EmployeeID As String)
        Me.EmployeeID = String.Empty
        LastName = String.Empty
        FirstName = String.Empty
        Name = String.Empty
        LocationID = String.Empty
        EmployeeType = EmployeeTypes.Unknown
        _UniqueID = Guid.NewGuid.ToString
        Me.EmployeeID = EmployeeID
    End Sub

    Public Sub New(EmployeeID As String, LocationID As String)
        Me.EmployeeID = String.Empty
        LastName = String.Empty
        FirstName = String.Empty
        Name = String.Empty
        Me.LocationID = String.Empty
        EmployeeType = EmployeeTypes.Unknown
        _UniqueID = Guid.NewGuid.ToString
        Me.EmployeeID = EmployeeID
        Me.LocationID = LocationID
    End Sub
    Public Property EmployeeID As String
    Public Property LastName As String
    Public Property FirstName As String
    Public Property Name As String
    Public Property LocationID As String
    Private _UniqueID As String
    Public Function UniqueID() As String
        Return _UniqueID
    End Function
    Public Property EmployeeType As EmployeeTypes
    Public Enum EmployeeTypes
        Unknown
        Technician
        ServiceWriter
        Manager
    End Enum

    ''' <summary>
    ''' Tag holds the uppercased composite id, not the raw EmployeeID, so code reading the selected
    ''' item gets, for example, "E7|NORTH" for EmployeeID "e7" at LocationID "north".
    ''' </summary>
    Public Function ToComboBox() As DevComponents.DotNetBar.ComboBoxItem
        Dim Output As New DevComponents.DotNetBar.ComboBoxItem
        Output.Text = Name
        Output.Tag = GetServiceHistoryId()
        Return Output
    End Function

    ''' <summary>
    ''' Uppercasing both parts makes ids that differ only in case equal, so Equals treats "e7" and
    ''' "E7" at the same location as one employee.
    ''' </summary>
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        If LocationID.Trim = String.Empty Then
            Return EmployeeID.ToUpper
        Else
            Return EmployeeID.ToUpper & "|" & LocationID.ToUpper
        End If
    End Function

    ''' <summary>
    ''' Only EmployeeID changes; GetServiceHistoryId still adds any existing LocationID and
    ''' uppercases the result.
    ''' </summary>
    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        EmployeeID = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Employee
        End Get
    End Property

    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals

        If ServiceHistoryItem Is Nothing OrElse Me.GetType() IsNot ServiceHistoryItem.GetType Then Return False
        Return ServiceHistoryItem.GetServiceHistoryId = Me.GetServiceHistoryId

    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType() IsNot ServiceHistoryItem.GetType Then Return False

        Dim OtherJson As String = JsonHelper.Serialize(ServiceHistoryItem)
        Dim ThisJson As String = JsonHelper.Serialize(Me)

        Return OtherJson = ThisJson
    End Function

    ''' <summary>
    ''' Returns this same instance with no lookup, so the caller gets back whatever fields are
    ''' already set.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        ' Always returns an empty string, so an employee never fails this check.
        Return String.Empty
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of EmployeeItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' The key is the raw EmployeeID without uppercasing or location, so it can differ from
        ' GetServiceHistoryId for the same employee.
        Return New KeyValuePair(Of String, String)(EmployeeID, Name)
    End Function

End Class

Public Class EmployeeSearchParameters
    ''' <summary>
    ''' Creates the inner item so the pass-through properties below never hit Nothing; unlike
    ''' customer first names, employee names are stored as given, without trimming.
    ''' </summary>
    Public Sub New()
        Employee = New EmployeeItem
    End Sub
    Public Property EmployeeId As String
        Get
            Return Employee.EmployeeID
        End Get
        Set(value As String)
            Employee.EmployeeID = value
        End Set
    End Property
    Public Property FirstName As String
        Get
            Return Employee.FirstName
        End Get
        Set(value As String)
            Employee.FirstName = value
        End Set
    End Property
    Public Property LastName As String
        Get
            Return Employee.LastName
        End Get
        Set(value As String)
            Employee.LastName = value
        End Set
    End Property
    ''' <summary>
    ''' Kept on this object itself rather than on the inner item; Employee is Friend, so only this
    ''' assembly reads the assembled item.
    ''' </summary>
    Public Property UseAllLocations As Boolean = False
    Friend Property Employee As EmployeeItem
End Class
