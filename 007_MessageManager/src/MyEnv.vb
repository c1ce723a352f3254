' Holds application-wide state as public module fields plus a few string constants; any code in
' the project can read or write them without qualification, and nothing here sets initial values,
' so each field starts at its type default.
Imports System.Data.OleDb
Imports System.Net.Mail
Imports DevComponents.DotNetBar
Imports System.Drawing.Printing
Imports Newtonsoft.Json.Linq

Public Module MyEnv

    Public g_debug As Boolean

    ''' <summary>
    ''' Starts as Nothing, so the list must be created before messages are added to it.
    ''' </summary>
    Public g_LstMessage As List(Of EntMessage)

    Public _appPath As String
    Public _flagRestart As Boolean
    Public _startPath As String
    Public _keyApp As String
    Public _userEnv As String
    Public _appVersion As String

    Public _leadActivityId As Integer
    Public _leadId As Integer

    Public _LockReview As Boolean

    Public _dataFolder As String
    Public _docFolder As String

    Public _companyId As Integer

    Public _isValidLicense As Boolean

    ''' <summary>
    ''' Being nullable, these default to Nothing rather than Date.MinValue, so an unset time stays
    ''' distinguishable.
    ''' </summary>
    Public _updateTime As Date?
    Public _serverTime As Date?

    Public _categoryKey As Integer?
    Public _replyMode As Boolean

    Public _timeReply As Integer

    Public _tagDefault As String

    Public _imei As String

    Public _flagTrialMode As Boolean

    Public _flagInHome As Boolean

    Public _isServerAPI As Boolean
    Public _apiURL As String

    Public _defaultMessageBoxText As String


#Region " CONSTANTS "

    Public Const g_setting As String = "SETTING"
    Public Const g_activeTabKey As String = "ACTIVE_TAB"
    Public Const g_reviewMode As String = "_review_"

    Public Const TICKET_CATEGORY As String = "TICKET"

#End Region

End Module
