' Carries a work order's ID, number, status text, status time and the shop's phone number.
Imports System.Web.Script.Serialization

Public Class WorkOrderStatusItem
    Public Property WorkOrderId As String = String.Empty
    Public Property WorkOrderNumber As String = String.Empty
    Public Property DateTimeStamp As Date
    Public Property StatusText As String = String.Empty
    Public Property ShopPhone As String = String.Empty

End Class
