<Serializable()> Public Class ShopCustomerPaymentItem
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
    ''' Unlike the other two Guids this one is nullable, so "no signature" can be held as Nothing.
    ''' </summary>
    Public Property SignatureGuid As Guid?

    Public Sub New()
        ShopCustomerPaymentId = 0
        PaymentRequestGuid = Nothing
        CreationDateTimeStamp = String.Empty
        WorkOrderId = String.Empty
        WorkOrderNumber = String.Empty
        InvoiceGuid = Nothing
        BalanceDue = 0
        FirstName = String.Empty
        LastName = String.Empty
        Company = String.Empty
        Address = String.Empty
        City = String.Empty
        State = String.Empty
        Zip = String.Empty
        EmailAddress = String.Empty
        PaymentTransactionId = String.Empty
        PaymentAuthCode = String.Empty
        PaymentDateTimeStamp = String.Empty
        SignatureGuid = Nothing
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.ShopCustomerPayment
        End Get
    End Property

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        ' CInt throws on non-numeric text and overflows beyond the Int32 range;
        ' GetServiceHistoryId gives back the same text, e.g. 42 and "42".
        ShopCustomerPaymentId = CInt(Id)
    End Sub

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return CStr(ShopCustomerPaymentId)
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        ' Needs the exact same runtime type, so a subclass instance never compares equal.
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then
            Return False
        Else
            ' Compares the JSON text of both objects, so every serialized property must match, not
            ' just the id.
            Dim OtherJson As String = JsonHelper.Serialize(ServiceHistoryItem)
            Dim ThisJson As String = JsonHelper.Serialize(Me)
            Return OtherJson = ThisJson
        End If
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of ShopCustomerPaymentItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String)
        ' Key is the numeric id as text; value is the payment request Guid's string form.
        Return New KeyValuePair(Of String, String)(CStr(ShopCustomerPaymentId), PaymentRequestGuid.ToString)
    End Function

    ''' <summary>
    ''' Unlike DetailEquals, this matches on the id alone.
    ''' </summary>
    Private Function IServiceHistory_Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then
            Return False
        End If

        ' Late-bound call on Object; the type check above ensures the member exists.
        Return (ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId)
    End Function
End Class
