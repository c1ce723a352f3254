''' <summary>
''' Hooks process-wide handlers for unhandled exceptions on Windows Forms threads and in the
''' AppDomain. Each exception is posted as an "errorlog" request carrying the stack trace, message,
''' management type, product id, computer name and OS name, and then the configured ErrorAction
''' runs. Nothing is hooked until Start is called, and Start does nothing under an attached debugger
''' unless EnableInDebugMode is set. An exception object that is not an Exception leads straight to
''' a relaunch.
''' </summary>
Public Class ErrorHandlerHelper
    Public Class ErrorHandlerParameters
        ''' <summary>
        ''' The default None only logs and lets the normal unhandled-exception behaviour follow.
        ''' </summary>
        Public Property ErrorAction As ErrorAction = ErrorAction.None
        Public Property EnableInDebugMode As Boolean = False
        Public Property UnifiedProductId As UnifiedProductLog.UnifiedProducts = UnifiedProductLog.UnifiedProducts.EvdaTo
    End Class

    Public Enum ErrorAction
        None = 0
        ShowErrorDialog = 1
        RestartProgram = 2
    End Enum

    Private Property _Parameters As ErrorHandlerParameters
    ''' <summary>
    ''' Set by Start once the handlers are attached, and read by TestErrorHandler to avoid attaching
    ''' them twice.
    ''' </summary>
    Private Property _IsStarted As Boolean = False

    Public Sub New(Parameters As ErrorHandlerParameters)
        _Parameters = Parameters
    End Sub

    Public Sub Start()
        Dim ProceedWithStart = True
        ' With a debugger attached and debug mode off, no handlers are added, so exceptions reach
        ' the debugger as usual.
        If Not _Parameters.EnableInDebugMode AndAlso Diagnostics.Debugger.IsAttached Then
            ProceedWithStart = False
        End If

        If ProceedWithStart Then
            _IsStarted = True
            ' ThreadException covers exceptions on Windows Forms message loops. UnhandledException
            ' covers other threads, and there the process still ends after the handler returns.
            AddHandler Application.ThreadException, AddressOf ThreadExceptionHandler
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        End If
    End Sub

    Private Sub UnhandledExceptionHandler(sender As Object, e As UnhandledExceptionEventArgs)
        ' TryCast yields Nothing when the thrown object is not an Exception, which HandleException
        ' treats by relaunching.
        HandleException(TryCast(e.ExceptionObject, Exception))
    End Sub

    Private Sub ThreadExceptionHandler(sender As Object, e As Threading.ThreadExceptionEventArgs)
        HandleException(e.Exception)
    End Sub

    Private Sub HandleException(e As Exception)
        If e IsNot Nothing Then
            'Log to server
            Dim ErrorStack = String.Empty
            If e.StackTrace IsNot Nothing Then
                ErrorStack = e.StackTrace
            End If
            Dim ErrorMessage = String.Empty
            If e.Message IsNot Nothing Then
                ErrorMessage = e.Message
            End If
            HttpHelper.ExecuteRalroVexApi(New HttpHelper.RalroVexApiParameters With {.RequestType = "errorlog", .PostData = ErrorStack, .AdditionalParametersList = New List(Of KeyValuePair(Of String, String)) From {
                            New KeyValuePair(Of String, String)("message", ErrorMessage),
                            New KeyValuePair(Of String, String)("shopmanagementtypeid", ShopManagement.Instance.GetManagementType()),
                            New KeyValuePair(Of String, String)("productid", _Parameters.UnifiedProductId),
                            New KeyValuePair(Of String, String)("computer", My.Computer.Name),
                            New KeyValuePair(Of String, String)("os", My.Computer.Info.OSFullName)
                        }
                    })
            'Do action
            Select Case _Parameters.ErrorAction
                Case ErrorAction.RestartProgram
                    OperatingSystemHelper.RelaunchSelf()
                Case ErrorAction.ShowErrorDialog
                    Dim fErrorForm As New ErrorForm(e)
                    fErrorForm.ShowDialog()
            End Select
        Else
            ' A relaunch also happens when there is no exception object to log.
            OperatingSystemHelper.RelaunchSelf()
        End If
    End Sub

    Public Sub TestErrorHandler()
        ' Start is called only when the handlers are not yet attached.
        If Not _IsStarted Then Start()
    End Sub

End Class
