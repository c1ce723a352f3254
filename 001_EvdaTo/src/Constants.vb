Public Class Constants
    Public Const LOGMEIN_SUPPORT_URL = "https://secure.logmeinrescue.com/Customer/Download.aspx?EntryID=YOUR_ENTRY_ID"
    Public Const RALROVEX_PHONE = "5555550100"
    ''' <summary>
    ''' Same pattern GetCloudPrint uses to format its SQL date literal.
    ''' </summary>
    Public Const UNIVERSAL_DATE_FORMAT = "yyyy-MM-dd HH:mm:ss"
    Public Const UNIVERSAL_DATE_FORMAT_NO_SECONDS = "yyyy-MM-dd HH:mm"
    Public Const UNIVERSAL_DATE_FORMAT_NO_TIME = "yyyy-MM-dd"
    Public Const INSPECTION_BASE_URL = "https://inspections.example/"
    ''' <summary>
    ''' Built from INSPECTION_BASE_URL, so changing the base moves the API address too.
    ''' </summary>
    Public Const INSPECTION_API_URL = INSPECTION_BASE_URL & "api/api.aspx"
End Class
