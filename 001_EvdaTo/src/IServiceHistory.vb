' Contract for service history items: an id getter and setter pair, a validity check, a tag for
' the kind of object, equality and detail comparison, population, cloning and conversion to a
' key/value pair.
Imports ShopManagement

Public Interface IServiceHistory


#Region "Properties & Id"
    Function GetServiceHistoryId() As String
    Sub SetServiceHistoryId(Id As String)


    ''' <summary>
    ''' Returns a String, not a Boolean, and takes into account whether the caller is a partner.
    ''' </summary>
    Function IsValid(IsPartner As Boolean) As String


    'Object Type Defines which type of Data we are showing
    ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType

#End Region


#Region "Copies/Clones/Equality"
    Overloads Function Equals(ServiceHistoryItem As Object) As Boolean
    Function DetailEquals(ServiceHistoryItem As Object) As Boolean
    Function PopulateData() As IServiceHistory
    Function Clone(IsPopulated As Boolean) As IServiceHistory


#End Region

    Overloads Function toKeyValuePair() As KeyValuePair(Of String, String)



End Interface
