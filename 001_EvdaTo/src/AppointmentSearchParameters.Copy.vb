''' <summary>
''' Carries appointment search criteria: a date range, an all-locations flag, and appointment,
''' customer and vehicle IDs that are stored on inner item objects the constructor creates. The ID
''' properties read and write straight through to those items. StartDateString and EndDateString
''' return the culture's short date, or an empty string for any date before 1901, which covers an
''' unset Date.
''' </summary>
Public Class AppointmentSearchParameters

    Public Sub New()
        UseAllLocations = False
        Customer = New CustomerItem
        Vehicle = New VehicleItem
        Appointment = New AppointmentItem
    End Sub

    Property AppointmentId As String
        Get
            Return Appointment.AppointmentID
        End Get
        Set(value As String)
            Appointment.AppointmentID = value
        End Set
    End Property
    Property CustomerId As String
        Get
            Return Customer.CustomerID
        End Get
        Set(value As String)
            Customer.CustomerID = value
        End Set
    End Property
    Property VehicleId As String
        Get
            Return Vehicle.VehicleID
        End Get
        Set(value As String)
            Vehicle.VehicleID = value
        End Set
    End Property
    Property StartDate As Date
    Property EndDate As Date
    Property UseAllLocations As Boolean
    Friend Property Customer As CustomerItem
    Friend Property Vehicle As VehicleItem
    Friend Property Appointment As AppointmentItem

    Function StartDateString() As String
        If Me.StartDate >= "1/1/1901" Then
            Return Me.StartDate.ToShortDateString
        Else
            Return String.Empty
        End If
    End Function
    Function EndDateString() As String
        If Me.EndDate >= "1/1/1901" Then
            Return Me.EndDate.ToShortDateString
        Else
            Return String.Empty
        End If
    End Function


End Class
