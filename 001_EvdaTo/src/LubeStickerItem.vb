' Holds next-service data tied to a work order and appointment, such as next odometer and date,
' viscosity, oil type and interval choices, of which ToJsonString exports only part.
Imports Newtonsoft.Json.Linq

Public Class LubeStickerItem
    Public Property WorkOrder As WorkOrderItem
    Public Property Appointment As AppointmentItem
    Public Property NextOdometer As String
    Public Property NextDate As DateTime
    Public Property Viscosity As String = String.Empty
    Public Property OilType As String = String.Empty
    Public Property AverageOdometerPerDay As Integer
    Public Property StatusMessage As String = String.Empty
    Public Property SelectedInterval As Integer = 0
    Public Property Interval As New ServiceIntervalItem

    ''' <summary>
    ''' Emits only NextOdometer, NextDate as current-culture short-date text, and Viscosity; every
    ''' other property stays out of the JSON.
    ''' </summary>
    Public Function ToJsonString() As String
        Dim jsonPayload As New JObject
        jsonPayload.Add(New JProperty("NextOdometer", NextOdometer))
        jsonPayload.Add(New JProperty("NextDate", NextDate.ToShortDateString))
        jsonPayload.Add(New JProperty("Viscosity", Viscosity))

        Return jsonPayload.ToString
    End Function
End Class
