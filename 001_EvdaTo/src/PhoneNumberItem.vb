''' <summary>
''' Holds one customer phone number and lets it take part in service history through
''' IServiceHistory. Every value assigned to PhoneNumber goes through RemoveNonNumeric before it is
''' stored. The formatting helpers cut the stored string at positions 3 and 6, but only when it is
''' exactly ten characters long; otherwise they return it unchanged or return an empty string.
''' Equals matches on the owning customer's id together with PhoneID, while DetailEquals compares
''' the JSON of both objects. GetFirstSMSnumber picks the preferred texting number from a list.
''' </summary>
<Serializable>
Public Class PhoneNumberItem
    Implements IServiceHistory
    ''' <summary>
    ''' Created up front so Equals can call Customer.GetServiceHistoryId without a null check; the
    ''' attribute keeps the customer out of API output.
    ''' </summary>
    <ExcludeFromApiResponse> Public Property Customer As New CustomerItem
    Public Property PhoneID As String = String.Empty
    ''' <summary>
    ''' Backing store that only ever receives the RemoveNonNumeric result, so every reader sees the
    ''' normalized string.
    ''' </summary>
    Private Property _PhoneNumber As String = String.Empty
    Public Property PhoneNumber As String
        Set(value As String)
            _PhoneNumber = RemoveNonNumeric(value)
        End Set
        Get
            Return _PhoneNumber
        End Get
    End Property
    Public Property PhoneType As String = String.Empty
    Public Property Extension As String = String.Empty
    Public Property Note As String = String.Empty
    Public Property IsPrimarySMS As Boolean = False
    Public Property IsSecondarySMS As Boolean = False
    Public Sub New()

    End Sub
    Public Sub New(Phone As String)
        PhoneNumber = RemoveNonNumeric(Phone)
    End Sub
    ''' <summary>
    ''' A primary SMS flag wins over a secondary one, and List.Find returns the first match in list
    ''' order, so with two primaries the earlier is chosen; the result is Nothing for a null list or
    ''' when no item is flagged.
    ''' </summary>
    Public Shared Function GetFirstSMSnumber(ByRef inPhoneNumberList As List(Of PhoneNumberItem)) As PhoneNumberItem
        Dim SMSnumber As PhoneNumberItem = Nothing
        If inPhoneNumberList IsNot Nothing Then
            SMSnumber = inPhoneNumberList.Find(Function(value) value.IsPrimarySMS)
            If IsNothing(SMSnumber) Then
                SMSnumber = inPhoneNumberList.Find(Function(value) value.IsSecondarySMS)
            End If
        End If
        Return SMSnumber
    End Function
    Public Shared Function FormatPhone(Phone As String) As String
        ' For example, "5551234567" becomes "(555) 123-4567", while a seven-character "1234567"
        ' comes back unchanged.
        If Phone.Length = 10 Then Phone = "(" & Phone.Substring(0, 3) & ") " & Phone.Substring(3, 3) & "-" & Phone.Substring(6, 4)
        Return Phone
    End Function
    Public Overrides Function ToString() As String
        Return FormatPhone(PhoneNumber)
    End Function
    Public Function toStringWithType() As String
        Return ToString() & " <" & PhoneType & ">"
    End Function
    Public Function IsValidPhone()
        ' Validity here is only a length check of exactly ten characters.
        Return If(PhoneNumber.Length = 10, True, False)
    End Function
    Public Function GetAreaCode() As String
        Dim AreaCode As String = String.Empty
        If IsValidPhone() Then AreaCode = PhoneNumber.Substring(0, 3)
        Return AreaCode
    End Function
    Public Function GetLast7(WithHyphen As Boolean) As String
        Dim Last7 As String = String.Empty
        ' For "5551234567" this yields "123-4567" with the hyphen or "1234567" without; the result
        ' is empty when the number is not ten long.
        If IsValidPhone() Then Last7 = PhoneNumber.Substring(3, 3) & If(WithHyphen, "-", "") & PhoneNumber.Substring(6, 4)
        Return Last7
    End Function
    Public Function ToStringWithHyphens() As String
        Dim Phone As String = RemoveNonNumeric(PhoneNumber)
        ' For example, "5551234567" becomes "555-123-4567".
        If Phone.Length = 10 Then Phone = String.Format("{0}-{1}-{2}", Phone.Substring(0, 3), Phone.Substring(3, 3), Phone.Substring(6, 4))
        Return Phone
    End Function
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return PhoneID
    End Function
    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        PhoneID = Id
    End Sub
    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.CustomerPhone
        End Get
    End Property
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        ' The runtime types must match exactly, so a subclass instance never equals a plain
        ' PhoneNumberItem.
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then Return False
        Dim Phone As PhoneNumberItem = TryCast(ServiceHistoryItem, PhoneNumberItem)
        If Phone Is Nothing Then Return False
        ' The separator keeps the ids from running together: customer "1" with phone "23" gives
        ' "1|23", and customer "12" with phone "3" gives "12|3", so the two do not collide.
        Return (Phone.Customer.GetServiceHistoryId & "|" & Phone.GetServiceHistoryId = Customer.GetServiceHistoryId & "|" & GetServiceHistoryId)
    End Function
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then Return False
        ' Any differing serialized property counts as a change, unlike Equals, which looks only at
        ' the ids.
        Return (JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me))
    End Function
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function
	Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
		Return ServiceHistoryUtilities.CloneServiceHistory(Me, IsPopulated)
	End Function
    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        Return New KeyValuePair(Of String, String)(PhoneID, PhoneNumber)
    End Function
End Class
