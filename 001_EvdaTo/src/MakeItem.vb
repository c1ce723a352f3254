' Represents a vehicle make as an IServiceHistory entry keyed by its numeric MakeId. The
' constructors chain, so every instance gets a fresh GUID in _UniqueID before MakeId and Name are
' set. Equals matches on type and id alone, while DetailEquals compares the JSON text of both
' objects; the other members return fixed values or delegate.
Imports System.Web.Script.Serialization

<Serializable()> _
Public Class MakeItem
    Implements IServiceHistory

#Region "Properties"
    Public Property MakeId As Integer = 0
    Public Property Name As String = String.Empty
    ''' <summary>
    ''' Assigned once per instance by the parameterless constructor and exposed only through
    ''' UniqueID(); two objects with the same MakeId still get different values.
    ''' </summary>
    Private _UniqueID As String

    Public Function UniqueID() As String
        Return _UniqueID
    End Function
#End Region

#Region "Constructors"
    Public Sub New()
        _UniqueID = Guid.NewGuid.ToString
    End Sub
    Public Sub New(MakeId As Integer)
        Me.New()
        Me.MakeId = MakeId
    End Sub
    Public Sub New(MakeId As Integer, Name As String)
        Me.New(MakeId)
        Me.Name = Name
    End Sub
#End Region

#Region "Interface Implementations"
    ''' <summary>
    ''' MakeId is converted implicitly to its decimal text, so a make with id 7 reports "7".
    ''' </summary>
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return MakeId
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        ' The string is converted implicitly to Integer, so "42" sets MakeId to 42, while text
        ' that is not a whole number makes the conversion throw.
        MakeId = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Make
        End Get
    End Property

    ''' <summary>
    ''' Calls GetServiceHistoryId late-bound on the Object argument, which works because the type
    ''' check has already ensured it is a MakeItem; Name is not compared.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType() IsNot ServiceHistoryItem.GetType() Then Return False
        Return ServiceHistoryItem.GetServiceHistoryId() = GetServiceHistoryId()
    End Function

    ''' <summary>
    ''' Serializes both objects with JsonHelper and compares the strings, so the result depends on
    ''' every member that serializer writes.
    ''' </summary>
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType() IsNot ServiceHistoryItem.GetType() Then Return False
        Dim json2 As String = JsonHelper.Serialize(ServiceHistoryItem)
        Dim json1 As String = JsonHelper.Serialize(Me)
        Return json1 = json2
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of MakeItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As Generic.KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' The key is MakeId as text and the value is Name, so make 7 named "Acme" gives the pair
        ' "7"/"Acme".
        Return New Generic.KeyValuePair(Of String, String)(MakeId, Name)
    End Function

#End Region

End Class
