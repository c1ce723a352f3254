' Holds an employee record with a role and the criteria object used to search employees.
' EmployeeItem takes part in service history through IServiceHistory, with a case-insensitive
' composite id of employee and location, and turns itself into a DotNetBar combo box entry whose
' Tag carries that id. Unlike CustomerItem, PopulateData does no lookup and IsValid accepts every
' instance.
Imports DevComponents.DotNetBar

''' <summary>
''' The various staff types.
''' </summary>
<Serializable()>
Public Class EmployeeItem
    Implements IServiceHistory

    Property EmployeeID As String
    Property LastName As String
    Property FirstName As String
    Property Name As String
    Property LocationID As String
    Enum EmployeeTypes
        Unknown
        Technician
        ServiceWriter
        Manager
    End Enum
    Property EmployeeType As EmployeeTypes
    Property EmployeeCode As String
    ''' <summary>
    ''' Fresh GUID string per instance, readable only through UniqueID.
    ''' </summary>
    Private _UniqueID As String

    Public Function UniqueID() As String
        Return _UniqueID
    End Function

    ''' <summary>
    ''' String fields start as String.Empty, because GetServiceHistoryId trims and upper-cases them
    ''' without null checks.
    ''' </summary>
    Sub New()
        EmployeeID = String.Empty
        LastName = String.Empty
        FirstName = String.Empty
        Name = String.Empty
        LocationID = String.Empty
        EmployeeType = EmployeeTypes.Unknown
        EmployeeCode = String.Empty
        _UniqueID = Guid.NewGuid.ToString
    End Sub
    Sub New(ByVal EmployeeID As String)
        Me.EmployeeID = String.Empty
        LastName = String.Empty
        FirstName = String.Empty
        Name = String.Empty
        LocationID = String.Empty
        EmployeeType = EmployeeTypes.Unknown
        EmployeeCode = String.Empty
        _UniqueID = Guid.NewGuid.ToString

        Me.EmployeeID = EmployeeID
    End Sub
    Sub New(ByVal EmployeeID As String, ByVal LocationID As String)
        Me.EmployeeID = String.Empty
        LastName = String.Empty
        FirstName = String.Empty
        Name = String.Empty
        Me.LocationID = String.Empty
        EmployeeType = EmployeeTypes.Unknown
        EmployeeCode = String.Empty
        _UniqueID = Guid.NewGuid.ToString

        Me.EmployeeID = EmployeeID
        Me.LocationID = LocationID
    End Sub

    ''' <summary>
    ''' The role tag is added unless the type is Unknown, so Name "N" with Technician shows "N
    ''' &lt;Technician&gt;". The Tag holds GetServiceHistoryId, so a selected entry maps back to
    ''' that id.
    ''' </summary>
    Function ToComboBox() As ComboBoxItem
        ToComboBox = New DevComponents.DotNetBar.ComboBoxItem
        ToComboBox.Text = Name

        If EmployeeType <> EmployeeTypes.Unknown Then ToComboBox.Text &= String.Format(" <{0}>", EmployeeType.ToString)

        ToComboBox.Tag = GetServiceHistoryId()
    End Function

    ''' <summary>
    ''' Both parts are upper-cased, so EmployeeID "e5" with LocationID "loc" gives "E5|LOC". Equals
    ''' therefore ignores letter case, while CustomerItem ids keep theirs.
    ''' </summary>
    Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        If LocationID.Trim = String.Empty Then
            GetServiceHistoryId = EmployeeID.ToUpper
        Else
            GetServiceHistoryId = EmployeeID.ToUpper & "|" & LocationID.ToUpper
        End If
    End Function

    ''' <summary>
    ''' Stores the id exactly as given, without upper-casing, and leaves LocationID unchanged.
    ''' </summary>
    Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        EmployeeID = Id
    End Sub

    ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Employee
        End Get
    End Property

    ''' <summary>
    ''' Equality rests only on the upper-cased service-history id, after confirming that the other
    ''' object is an EmployeeItem.
    ''' </summary>
    Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        Else
            Return ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId()
        End If
    End Function

    ''' <summary>
    ''' Compares the full JSON serialization of both objects, so this is stricter than Equals and is
    ''' sensitive to case in every serialized field.
    ''' </summary>
    Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        Else
            Return (JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me))
        End If
    End Function

    ''' <summary>
    ''' Returns this same instance with no lookup, so the caller receives the data it already had.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    ''' <summary>
    ''' Always returns "", so no employee fails validation whatever IsPartner is.
    ''' </summary>
    Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim _IsValid As String = String.Empty

        Return _IsValid.Trim
    End Function

    Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of EmployeeItem)(Me, IsPopulated)
    End Function

    'keyvaluepair
    Function toKeyValuePair() As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(EmployeeID, Name)
    End Function


End Class

''' <summary>
''' Search criteria that forward the id and name values to the wrapped Employee, which the
''' constructor creates, and add a flag for searching all locations.
''' </summary>
Public Class EmployeeSearchParameters
    Sub New()
        UseAllLocations = False
        Employee = New EmployeeItem
    End Sub

    Property EmployeeId As String
        Set(value As String)
            Employee.EmployeeID = value
        End Set
        Get
            Return Employee.EmployeeID
        End Get
    End Property
    Property FirstName As String
        Set(value As String)
            Employee.FirstName = value
        End Set
        Get
            Return Employee.FirstName
        End Get
    End Property
    Property LastName As String
        Set(value As String)
            Employee.LastName = value
        End Set
        Get
            Return Employee.LastName
        End Get
    End Property
    Property UseAllLocations As Boolean
    Friend Property Employee As EmployeeItem
End Class
