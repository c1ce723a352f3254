''' <summary>
''' Holds a customer's spending and visit figures as plain settable properties, with amounts and
''' counts starting at zero.
''' </summary>
Public Class CustomerExtendedStatsItem

    Property PastDueBalance As Decimal = 0.0
    Property TotalSpent As Decimal = 0.0
    ''' <summary>
    ''' Stored as given; nothing here derives it from TotalSpent and TotalVisits.
    ''' </summary>
    Property AverageSpent As Decimal = 0.0
    Property TotalVisits As Integer = 0
    ''' <summary>
    ''' Unset dates stay Date.MinValue.
    ''' </summary>
    Property FirstVisit As Date = Nothing
    Property LastVisit As Date = Nothing
    Property NextAppointment As Date = Nothing

End Class
