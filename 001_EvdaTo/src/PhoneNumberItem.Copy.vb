''' <summary>
''' Call log entry. PhoneNum is stored as digits only, so formatting and searching both work on the
''' stripped value.
''' </summary>
Public Class PhoneCallItem
    Public Enum PhoneDirection
        Unknown
        Inbound
        Outbound
    End Enum


    Public Property LogID As String = String.Empty
    Public Property CallDate As DateTime = Date.Now
    Public Property CallName As String = String.Empty
    Private Property _PhoneNum As String = String.Empty
    Public Property PhoneNum As String
        Get
            Return _PhoneNum
        End Get
        Set(value As String)
            ' Only digits are kept, so "(555) 123-4567" is stored as "5551234567".
            _PhoneNum = Utilities.RemoveNonNumeric(value)
        End Set
    End Property
    Public Property Customer As CustomerItem
    Public Property CallDuration As Integer = 0
    Public Property CallDirection As PhoneDirection
    Public Property Rings As Integer = 0
    Public Property LineNumber As Integer = 0
    Public Property Notes As String = String.Empty
    Public Function GetDirection() As String
        ' Gives the member name, e.g. "Inbound", which SetDirection can read back.
        Return [Enum].GetName(GetType(PhoneDirection), CallDirection)
    End Function
    ''' <summary>
    ''' Enum.TryParse writes the default on failure, so an unrecognised value leaves CallDirection
    ''' as Unknown.
    ''' </summary>
    Public Sub SetDirection(ByVal value As String)
        [Enum].TryParse(value, CallDirection)
    End Sub
    Public Function GetFormattedPhoneNumber() As String
        Dim Phone = PhoneNum
        ' Only a 10-digit number is formatted: "5551234567" becomes "(555) 123-4567". Other
        ' lengths come back as stored digits.
        If (Phone.Length = 10) Then
            Phone = "(" + PhoneNum.Substring(0, 3) + ") " + PhoneNum.Substring(3, 3) + "-" + PhoneNum.Substring(6, 4)
        End If
        Return Phone
    End Function
    Public Function GetFormattedCallDuration() As String
        Dim StringDuration = String.Empty
        ' A zero duration counts as still running only on the call's own day. A zero duration on
        ' an earlier day gives an empty string.
        If ((CallDuration = 0) AndAlso (Me.CallDate.Date = Date.Today.Date)) Then
            StringDuration = "IN PROGRESS"
        Else
            ' 125 seconds gives 2 minutes and 5 seconds, shown as "2 minutes 5 seconds". 60 gives
            ' "1 minute" and 1 gives "1 second".
            Dim iMinutes As Integer = CInt(Math.Floor(CDec(CallDuration) / CDec(60)))
            Dim iSeconds As Integer = CallDuration Mod 60
            If iMinutes > 0 Then
                StringDuration = CStr(iMinutes) + " minute" + If(iMinutes = 1, "", "s")
                If (iSeconds > 0) Then
                    StringDuration += " "
                End If
            End If
            If (iSeconds > 0) Then
                StringDuration += CStr(iSeconds) + " second" + If(iSeconds = 1, "", "s")
            End If
        End If
        Return StringDuration
    End Function
    ''' <summary>
    ''' Case-insensitive match on name and company. A null SearchText throws on ToUpper.
    ''' </summary>
    Public Function Contains(ByVal SearchText As String) As Boolean
        SearchText = SearchText.ToUpper()
        If (CallName.ToUpper.Contains(SearchText)) Then Return True
        ' The phone is compared as digits only, so a search with punctuation such as "555-12" does
        ' not match it.
        If (PhoneNum.Contains(SearchText)) Then Return True
        ' A call may have no linked customer.
        If Not IsNothing(Customer) Then
            If (Customer.GetCustomerCompany.ToUpper.Contains(SearchText)) Then Return True
        End If
        Return False
    End Function
End Class
''' <summary>
''' Customer phone number tracked in service history. Identity is the customer id plus the phone id.
''' </summary>
<Serializable> Public Class PhoneNumberItem
    Implements IServiceHistory
    <ExcludeFromApiResponse>
    Public Property Customer As New CustomerItem
    Public Property PhoneID As String = String.Empty
    Private Property _PhoneNumber As String = String.Empty
    Public Property PhoneNumber As String
        Get
            Return _PhoneNumber
        End Get
        Set(value As String)
            _PhoneNumber = Utilities.RemoveNonNumeric(value)
        End Set
    End Property
    Public Property PhoneType As String = String.Empty
    Public Property Extension As String = String.Empty
    Public Property Note As String = String.Empty
    Public Property IsPrimarySMS As Boolean = False
    Public Property IsSecondarySMS As Boolean = False

    ''' <summary>
    ''' A primary SMS number wins over a secondary one, and the first match in list order is taken.
    ''' Returns Nothing for a null list or when neither flag is set.
    ''' </summary>
    Public Shared Function GetFirstSMSnumber(ByRef inPhoneNumberList As List(Of PhoneNumberItem)) As PhoneNumberItem
        Dim outPhone As PhoneNumberItem = Nothing
        If inPhoneNumberList IsNot Nothing Then
            outPhone = inPhoneNumberList.Find(Function(value As PhoneNumberItem)
                                                  Return value.IsPrimarySMS
                                              End Function)
            If IsNothing(outPhone) Then
                outPhone = inPhoneNumberList.Find(Function(value As PhoneNumberItem)
                                                      Return value.IsSecondarySMS
                                                  End Function)
            End If
        End If
        Return outPhone
    End Function

    Public Sub New()
    End Sub
    Public Sub New(ByVal Phone As String)
        PhoneNumber = Utilities.RemoveNonNumeric(Phone)
    End Sub
    ''' <summary>
    ''' Expects digits only and throws on Nothing. Any length other than 10 is returned unchanged.
    ''' </summary>
    Public Shared Function FormatPhone(ByVal Phone As String) As String
        If Phone.Length = 10 Then
            Phone = "(" & Phone.Substring(0, 3) & ") " & Phone.Substring(3, 3) & "-" & Phone.Substring(6, 4)
        End If
        Return Phone
    End Function
    Public Overrides Function ToString() As String
        Return FormatPhone(PhoneNumber)
    End Function
    Public Function toStringWithType() As String
        Return ToString() + " <" + PhoneType + ">"
    End Function
    Public Function IsValidPhone()
        Return (PhoneNumber.Length = 10)
    End Function
    Public Function GetAreaCode() As String
        Dim AreaCode As String = String.Empty
        ' The area code and the last seven digits are empty unless the number has exactly 10
        ' digits. "5551234567" gives "555" and "123-4567".
        If CBool(IsValidPhone()) Then
            AreaCode = PhoneNumber.Substring(0, 3)
        End If
        Return AreaCode
    End Function
    Public Function GetLast7(ByVal WithHyphen As Boolean) As String
        Dim Phone7 = String.Empty
        If CBool(IsValidPhone()) Then
            Phone7 = PhoneNumber.Substring(3, 3) + If(WithHyphen, "-", "") + PhoneNumber.Substring(6, 4)
        End If
        Return Phone7
    End Function
    Public Function ToStringWithHyphens() As String
        Dim sPhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber)
        ' "5551234567" becomes "555-123-4567".
        If sPhoneNumber.Length = 10 Then sPhoneNumber = String.Format("{0}-{1}-{2}", sPhoneNumber.Substring(0, 3), sPhoneNumber.Substring(3, 3), sPhoneNumber.Substring(6, 4))
        Return sPhoneNumber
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
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then
            Return False
        End If

        Dim Phone As PhoneNumberItem = TryCast(ServiceHistoryItem, PhoneNumberItem)

        If Phone Is Nothing Then Return False

        ' The "|" keeps ids such as "1"+"23" and "12"+"3" from comparing equal. Two phones with
        ' the same PhoneID under different customers are not equal.
        Return (Phone.Customer.GetServiceHistoryId & "|" & Phone.GetServiceHistoryId) = (Customer.GetServiceHistoryId & "|" & GetServiceHistoryId())

    End Function
    Public Overloads Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then
            Return False
        End If
        ' Any difference in a serialized property counts as a change, including Customer.
        Return (JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me))
    End Function
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function
    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of PhoneNumberItem)(Me, IsPopulated)
    End Function
    Public Function toKeyValuePair() As KeyValuePair(Of String, String)
        ' Pairs the id with the bare digits, not the formatted number.
        Return New KeyValuePair(Of String, String)(PhoneID, PhoneNumber)
    End Function
End Class
''' <summary>
''' Phone type label for service history. Description doubles as its id.
''' </summary>
Public Class PhoneNumberLabelItem
    Implements IServiceHistory
    Public Property Description As String = String.Empty
    Public Sub New()
    End Sub
    Public Sub New(ByVal Description As String)
        Me.Description = Description
    End Sub
    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.PhoneNumberType
        End Get
    End Property
    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        Description = Id
    End Sub
    Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return Description
    End Function
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function
    Public Overloads Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then
            Return False
        End If
        ' Detail and identity comparisons are the same test, because the label has no other data.
        Return (ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId())
    End Function
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function
    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of PhoneNumberLabelItem)(Me, IsPopulated)
    End Function
    Public Function toKeyValuePair() As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(Description, Description)
    End Function
    ''' <summary>
    ''' Implements the interface Equals without overriding Object.Equals.
    ''' </summary>
    Private Overloads Function IServiceHistory_Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then
            Return False
        End If
        Return (ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId())
    End Function
End Class
