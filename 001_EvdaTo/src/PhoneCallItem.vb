''' <summary>
''' Holds one logged phone call and prepares it for display and search. Every assignment to PhoneNum
''' passes through RemoveNonNumeric before storage, and the formatting and search helpers read that
''' stored form. The call direction is kept as an enum, and GetDirection and SetDirection convert it
''' to and from its name. Customer is optional and is only consulted by Contains.
''' </summary>
Public Class PhoneCallItem
    Enum PhoneDirection
        Unknown = 0
        Inbound
        Outbound
    End Enum
    Public Property LogID As String = String.Empty
    Public Property CallDate As Date = Date.Now
    Public Property CallName As String = String.Empty
    ''' <summary>
    ''' Only the PhoneNum setter writes this backing field, so it holds whatever RemoveNonNumeric
    ''' returned for the last assignment.
    ''' </summary>
    Private Property _PhoneNum As String = String.Empty
    Public Property PhoneNum As String
        Set(value As String)
            _PhoneNum = RemoveNonNumeric(value)
        End Set
        Get
            Return _PhoneNum
        End Get
    End Property
    Public Property Customer As CustomerItem
    Public Property CallDuration As Integer = 0
    Public Property CallDirection As PhoneDirection
    Public Property Rings As Integer = 0
    Public Property LineNumber As Integer = 0
    Public Property Notes As String = String.Empty
    Public Function GetDirection() As String
        ' CallDirection has no initializer, so it starts at 0 (Unknown). GetName returns Nothing
        ' for a numeric value outside the enum.
        Return [Enum].GetName(GetType(PhoneDirection), CallDirection)
    End Function
    Public Sub SetDirection(ByVal value As String)
        Dim t As PhoneDirection = CallDirection
        ' Parsing is case-sensitive and also accepts numeric text, so "2" gives Outbound. On
        ' failure TryParse writes the default into t, so bad input sets the direction to Unknown
        ' rather than leaving it unchanged.
        [Enum].TryParse(value, t)
        CallDirection = t
    End Sub
    Public Function GetFormattedPhoneNumber() As String
        Dim s As String = PhoneNum
        ' Only exactly ten digits are reformatted, so "0123456789" becomes "(012) 345-6789". Any
        ' other length is returned as stored.
        If s.Length = 10 Then s = "(" & PhoneNum.Substring(0, 3) & ") " & PhoneNum.Substring(3, 3) & "-" & PhoneNum.Substring(6, 4)
        Return s
    End Function
    Public Function GetFormattedCallDuration() As String
        Dim CallText As String = String.Empty
        ' A zero duration logged today is shown as in progress. On an earlier date, zero produces
        ' an empty string because both parts are zero.
        If CallDuration = 0 AndAlso CallDate.Date = Date.Today.Date Then
            CallText = "IN PROGRESS"
        Else
            ' For 125 seconds, Mins is 2 and Secs is 5, giving "2 minutes 5 seconds". For 60
            ' seconds the result is "1 minute".
            Dim Mins As Integer = Math.Floor(CallDuration / 60D)
            Dim Secs As Integer = CallDuration Mod 60
            If Mins > 0 Then
                CallText = Mins & " minute" & If(Mins = 1, "", "s")
                If Secs > 0 Then CallText &= " "
            End If
            If Secs > 0 Then CallText &= Secs & " second" & If(Secs = 1, "", "s")
        End If
        Return CallText
    End Function
    Public Function Contains(SearchText As String) As Boolean
        ' The search text is upper-cased, but phone numbers are compared against stored digits. A
        ' formatted query such as "(012)" therefore never matches the number.
        SearchText = SearchText.ToUpper
        If CallName.ToUpper.Contains(SearchText) Then
            Return True
        ElseIf PhoneNum.Contains(SearchText) Then
            Return True
        ElseIf Customer IsNot Nothing AndAlso Customer.GetCustomerCompany.ToUpper.Contains(SearchText) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
