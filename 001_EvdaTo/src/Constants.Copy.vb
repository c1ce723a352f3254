''' <summary>
''' Holds shared string constants: a remote-support download address, a support phone number, three
''' date format patterns (full timestamp, to the minute, date only) and the inspection service's
''' base and API addresses.
''' </summary>
Public Class Constants
    Public Const LOGMEIN_SUPPORT_URL As String = "https://secure.logmeinrescue.com/Customer/Download.aspx?EntryID=YOUR_ENTRY_ID"
    Public Const RALROVEX_PHONE As String = "5550100199"
    Public Const UNIVERSAL_DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"
    Public Const UNIVERSAL_DATE_FORMAT_NO_SECONDS As String = "yyyy-MM-dd HH:mm"
    Public Const UNIVERSAL_DATE_FORMAT_NO_TIME As String = "yyyy-MM-dd"
    Public Const INSPECTION_BASE_URL As String = "https://inspection.example/"
    Public Const INSPECTION_API_URL As String = "https://inspection.example/api/api.aspx"
End Class
