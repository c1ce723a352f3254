''' <summary>
''' Carries one shop customer payment: request and invoice GUIDs, work order, balance, billing
''' contact, transaction result and an optional signature. It exposes this through IServiceHistory
''' so it can be handled alongside other service history records. Identity runs through
''' ShopCustomerPaymentId, which the id methods, toKeyValuePair and the interface Equals all use.
''' DetailEquals compares the full JSON content instead, and cloning is handed to
''' ServiceHistoryUtilities.
''' </summary>
<Serializable()>
Public Class ShopCustomerPaymentItem
    Implements IServiceHistory

    Public Property ShopCustomerPaymentId As Integer
    Public Property PaymentRequestGuid As Guid
    Public Property CreationDateTimeStamp As String

    Public Property WorkOrderId As String
    Public Property WorkOrderNumber As String

    Public Property InvoiceGuid As Guid
    Public Property BalanceDue As Double

    Public Property FirstName As String
    Public Property LastName As String
    Public Property Company As String
    Public Property Address As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property EmailAddress As String

    Public Property PaymentTransactionId As String
    Public Property PaymentAuthCode As String
    Public Property PaymentDateTimeStamp As String

    ''' <summary>
    ''' Nullable, unlike the other GUIDs, so a payment without a signature holds no value rather
    ''' than Guid.Empty.
    ''' </summary>
    Public Property SignatureGuid As Guid?

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            ' Constant, so every instance reports ShopCustomerPayment.
            Return ShopManagement.ServiceHistoryObjectType.ShopCustomerPayment
        End Get
    End Property

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        ' Id arrives as text and is converted implicitly to the Integer field; text that cannot be
        ' read as a number throws an InvalidCastException.
        Me.ShopCustomerPaymentId = Id
    End Sub

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        ' The Integer id is returned in string form, so 42 becomes "42".
        Return Me.ShopCustomerPaymentId
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        ' Returns String.Empty for either IsPartner value, since this record carries no checks of
        ' its own.
        Return String.Empty
    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        ' Different runtime types, subclasses included, never match.
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType = ServiceHistoryItem.GetType Then Return False
        ' Matches only when both serialize to identical JSON, so every serialized property counts,
        ' not just the id.
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        ' Already holds all its data, so it returns itself rather than a new object.
        Return Me
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        ' Passes the concrete type so the shared helper can produce a ShopCustomerPaymentItem, and
        ' forwards IsPopulated unchanged.
        Return ServiceHistoryUtilities.CloneServiceHistory(Of ShopCustomerPaymentItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair

        ' The key is the payment id as text, and the value is the request GUID in its default
        ' string format.
        Return New KeyValuePair(Of String, String)(Me.ShopCustomerPaymentId, Me.PaymentRequestGuid.ToString)
    End Function

    Public Sub New()
        Me.ShopCustomerPaymentId = 0
        ' Assigning Nothing to a Guid yields Guid.Empty, because Guid is a value type.
        Me.PaymentRequestGuid = Nothing
        Me.CreationDateTimeStamp = String.Empty

        Me.WorkOrderId = String.Empty
        Me.WorkOrderNumber = String.Empty

        Me.InvoiceGuid = Nothing
        Me.BalanceDue = 0.0

        Me.FirstName = String.Empty
        Me.LastName = String.Empty
        Me.Company = String.Empty
        Me.Address = String.Empty
        Me.City = String.Empty
        Me.State = String.Empty
        Me.Zip = String.Empty
        Me.EmailAddress = String.Empty

        Me.PaymentTransactionId = String.Empty
        Me.PaymentAuthCode = String.Empty
        Me.PaymentDateTimeStamp = String.Empty

        Me.SignatureGuid = Nothing

    End Sub

    ''' <summary>
    ''' Private, so it is reachable only through an IServiceHistory reference and does not replace
    ''' Object.Equals.
    ''' </summary>
    Private Overloads Function IServiceHistory_Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals

        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType = ServiceHistoryItem.GetType Then Return False

        ' The parameter is typed Object, so GetServiceHistoryId is late-bound; the type check
        ' above ensures the method exists. Ids 7 and 7 compare as "7" = "7".
        Return (ServiceHistoryItem.GetServiceHistoryId = Me.GetServiceHistoryId)
    End Function

End Class
