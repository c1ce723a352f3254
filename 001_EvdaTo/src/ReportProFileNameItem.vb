''' <summary>
''' Groups six name fields, each starting as an empty string.
''' </summary>
Public Class ReportProFileNameItem
    Public Property Data = ""
    Public Property Rev = ""
    Public Property Est = ""
    Public Property EstRev = ""
    Public Property Options = ""
    Public Property Reports = ""
End Class
