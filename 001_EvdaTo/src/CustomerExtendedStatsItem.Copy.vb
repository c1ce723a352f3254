''' <summary>
''' Holds a customer's spending totals and visit dates; any date left unset keeps Date's default
''' value.
''' </summary>
Public Class CustomerExtendedStatsItem
   Property PastDueBalance As Decimal = 0
   Property TotalSpent As Decimal = 0
   Property AverageSpent As Decimal = 0
   Property TotalVisits As Integer = 0
   Property FirstVisit As Date = Nothing
   Property LastVisit As Date = Nothing
   Property NextAppointment As Date = Nothing
End Class
