Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Automation

''' <summary>
''' Window functions of user32 for reading and filling another program's window, and the ODBC
''' installer's SQLConfigDataSourceW. Where user32 is absent the calls throw DllNotFoundException
''' (EntryPointNotFoundException under Mono); GetOpenWindows then finds no window and
''' ShowWindowWithoutFocus shows the form plainly.
''' </summary>
Public Class Win32Helper

    Private Const WM_SETTEXT As Integer = &HC
    Private Const WM_GETTEXT As Integer = &HD
    Private Const WM_GETTEXTLENGTH As Integer = &HE
    Private Const SW_SHOWNOACTIVATE As Integer = 4
    Private Const FLASHW_CAPTION As Integer = 1
    Private Const FLASHW_TRAY As Integer = 2

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FLASHWINFO
        Public cbSize As Integer
        Public hwnd As IntPtr
        Public dwFlags As Integer
        Public uCount As Integer
        Public dwTimeout As Integer
    End Structure

    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    Public Declare Unicode Function FindWindow Lib "user32" Alias "FindWindowW" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Public Declare Unicode Function FindWindowByCaption Lib "user32" Alias "FindWindowW" (ByVal ZeroOnly As IntPtr, ByVal lpWindowName As String) As IntPtr
    Public Declare Unicode Function FindWindowEx Lib "user32" Alias "FindWindowExW" (ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
    Public Declare Unicode Function SQLConfigDataSourceW Lib "odbccp32" (ByVal hwndParent As Integer, ByVal fRequest As Integer, ByVal lpszDriver As String, ByVal lpszAttributes As String) As Boolean
    Private Declare Unicode Function SendMessage Lib "user32" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As StringBuilder) As IntPtr
    Private Declare Unicode Function SendMessage Lib "user32" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As String) As IntPtr
    Private Declare Unicode Function SendMessage Lib "user32" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Unicode Function GetClassNameW Lib "user32" (ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    Private Declare Unicode Function GetWindowTextW Lib "user32" (ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    Private Declare Function IsWindowVisible Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    Private Declare Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Private Declare Function FlashWindowEx Lib "user32" (ByRef pwfi As FLASHWINFO) As Boolean

    Public Shared Function GetLastError() As Integer
        Return Marshal.GetLastWin32Error()
    End Function

    Public Shared Function GetClassName(hWnd As IntPtr) As String
        Dim ClassName As New StringBuilder(256)
        GetClassNameW(hWnd, ClassName, ClassName.Capacity)
        Return ClassName.ToString
    End Function

    ''' <summary>
    ''' The text of a control in another process (WM_GETTEXT), which GetWindowText cannot read.
    ''' </summary>
    Public Shared Function GetTextFromHandle(hWnd As IntPtr) As String
        Dim Length As Integer = SendMessage(hWnd, WM_GETTEXTLENGTH, IntPtr.Zero, IntPtr.Zero).ToInt32
        Dim Text As New StringBuilder(Length + 1)
        SendMessage(hWnd, WM_GETTEXT, New IntPtr(Text.Capacity), Text)
        Return Text.ToString
    End Function

    Public Shared Sub SetText(hWnd As IntPtr, Text As String)
        SendMessage(hWnd, WM_SETTEXT, IntPtr.Zero, Text)
    End Sub

    Public Shared Sub SetText(Element As AutomationElement, Text As String)
        CType(Element.GetCurrentPattern(ValuePattern.Pattern), ValuePattern).SetValue(Text)
    End Sub

    ''' <summary>
    ''' Selects the first item of the combo box whose name is Text.
    ''' </summary>
    Public Shared Sub SelectComboboxItem(ComboBox As AutomationElement, Text As String)
        Dim Expand As Object = Nothing
        If ComboBox.TryGetCurrentPattern(ExpandCollapsePattern.Pattern, Expand) Then CType(Expand, ExpandCollapsePattern).Expand()
        Dim Item As AutomationElement = ComboBox.FindFirst(TreeScope.Descendants, New PropertyCondition(AutomationElement.NameProperty, Text))
        If Item IsNot Nothing Then CType(Item.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
    End Sub

    ''' <summary>
    ''' The titles of the visible top-level windows that have one.
    ''' </summary>
    Public Shared Function GetOpenWindows() As List(Of String)
        Dim Titles As New List(Of String)
        Try
            EnumWindows(Function(hWnd As IntPtr, lParam As IntPtr)
                            Dim Title As New StringBuilder(512)
                            If IsWindowVisible(hWnd) AndAlso GetWindowTextW(hWnd, Title, Title.Capacity) > 0 Then Titles.Add(Title.ToString)
                            Return True
                        End Function, IntPtr.Zero)
        Catch ex As TypeLoadException
        End Try
        Return Titles
    End Function

    ''' <summary>
    ''' Flashes the window's caption and/or taskbar button Count times.
    ''' </summary>
    Public Shared Function FlashWindow(hWnd As IntPtr, Caption As Boolean, Tray As Boolean, Count As Integer) As Boolean
        Dim Info As New FLASHWINFO With {.hwnd = hWnd, .uCount = Count, .dwFlags = If(Caption, FLASHW_CAPTION, 0) Or If(Tray, FLASHW_TRAY, 0)}
        Info.cbSize = Marshal.SizeOf(Info)
        Return FlashWindowEx(Info)
    End Function

    ''' <summary>
    ''' Shows the form without taking the focus from the window the user is working in.
    ''' </summary>
    Public Shared Sub ShowWindowWithoutFocus(Form As Form)
        Try
            ShowWindow(Form.Handle, SW_SHOWNOACTIVATE)
        Catch ex As TypeLoadException
            Form.Show()
        End Try
    End Sub
End Class
