Imports EvdaTo
''' <summary>
''' One incoming call as the caller-ID device reports it: the shop's customers with that phone number, and the call's
''' row in BOT_CallerID_Log, logged when the call comes in and updated when a customer is chosen for it.
''' </summary>
Public Class CallRecord
    Public Enum CallMatchType
        SingleMatch
        MultipleMatch
        NoMatch
    End Enum

    ' the logged call; UpdatePhoneCall finds its row again by CallDate, LineNumber and PhoneNum
    Private ReadOnly _PhoneCall As New PhoneCallItem With {.CallDirection = PhoneCallItem.PhoneDirection.Inbound}

    Public ReadOnly Property CustomerList As List(Of CustomerItem)
    Public ReadOnly Property MatchType As CallMatchType

    Public Sub New(PhoneNumber As String, CallName As String, Line As Integer)
        ' whole seconds, so the date still matches once the database has stored it at its own precision
        Dim Received As Date = Date.Now
        _PhoneCall.CallDate = Received.AddTicks(-(Received.Ticks Mod TimeSpan.TicksPerSecond))
        _PhoneCall.PhoneNum = PhoneNumber
        _PhoneCall.CallName = CallName
        _PhoneCall.LineNumber = Line
        ' a customer the backend could not load comes back as Nothing
        CustomerList = ShopManagement.Instance.GetCustomersFromPhone(New PhoneNumberItem(_PhoneCall.PhoneNum), False).Where(Function(Found) Found IsNot Nothing).ToList
        Select Case CustomerList.Count
            Case 0
                MatchType = CallMatchType.NoMatch
            Case 1
                MatchType = CallMatchType.SingleMatch
                Customer = CustomerList(0)
            Case Else
                MatchType = CallMatchType.MultipleMatch
        End Select
        ShopManagement.Instance.InsertPhoneCall(_PhoneCall)
    End Sub

    Public ReadOnly Property FormattedPhone As String
        Get
            Return _PhoneCall.GetFormattedPhoneNumber()
        End Get
    End Property

    Public ReadOnly Property Line As Integer
        Get
            Return _PhoneCall.LineNumber
        End Get
    End Property

    Public Property Customer As CustomerItem
        Get
            Return _PhoneCall.Customer
        End Get
        Set(value As CustomerItem)
            _PhoneCall.Customer = value
        End Set
    End Property

    ''' <summary>
    ''' The customer's name once one is known, else the name the caller-ID device gave (may be empty).
    ''' </summary>
    Public Function GetDisplayName() As String
        If Customer IsNot Nothing Then Return Customer.GetCustomerCompany()
        Return _PhoneCall.CallName
    End Function

    Public Function GetPhoneCallItem() As PhoneCallItem
        Return _PhoneCall
    End Function
End Class
