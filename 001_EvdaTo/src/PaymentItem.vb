' Defines a payment record against a work order and the payment-type values it refers to, with a
' shared helper that supplies a fixed set of standard types.
Imports System.Collections.Generic
Public Class PaymentItem
    Property PaymentID As String = String.Empty
    Property WorkOrder As WorkOrderItem
    Property PaymentType As PaymentTypeItem
    Property Amount As Decimal = 0.0
    Property AuthorizationCode As String = String.Empty
    Property TransactionId As String = String.Empty
    Property Signature As Drawing.Image = Nothing
    ''' <summary>
    ''' Defaults to the local date and time at which the instance is constructed.
    ''' </summary>
    Property PaymentDate As Date = Date.Now
    Property LastFourDigits As String = String.Empty
End Class

Public Class PaymentTypeItem
    Property PaymentTypeID As String
    Property Description As String

    Public Sub New()
    End Sub
    Public Sub New(PaymentTypeID As String, Description As String)
        Me.PaymentTypeID = PaymentTypeID
        Me.Description = Description
    End Sub
    ''' <summary>
    ''' Returns Description, so any display that relies on ToString shows it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Description
    End Function
    ''' <summary>
    ''' Builds a new list on every call, so callers may change it freely; each entry uses the same
    ''' text for its ID and Description.
    ''' </summary>
    Public Shared Function GetStandardPaymentTypes() As List(Of PaymentTypeItem)
        Dim paymentTypes As New List(Of PaymentTypeItem)
        paymentTypes.Add(New PaymentTypeItem("VISA", "VISA"))
        paymentTypes.Add(New PaymentTypeItem("MASTERCARD", "MASTERCARD"))
        paymentTypes.Add(New PaymentTypeItem("AMERICAN EXPRESS", "AMERICAN EXPRESS"))
        paymentTypes.Add(New PaymentTypeItem("DISCOVER", "DISCOVER"))
        paymentTypes.Add(New PaymentTypeItem("OTHER", "OTHER"))
        Return paymentTypes
    End Function
End Class
