' Stands in for the caller-ID device (the unit on the shop's telephone lines that reports each incoming call's number,
' caller name and line), which these machines lack. It watches a text file on this machine: every line
' "number,name,line" appended to it (ending with a line break) is reported as one incoming call. Lines that were in
' the file before Start are old calls and are not reported.
Imports System.Threading

Public Class Device
    Implements IDisposable

    ''' <summary>Raised on a worker thread for each call line appended to the file.</summary>
    Public Event CallReceived(Number As String, Name As String, Line As Integer)

    Public ReadOnly Property FilePath As String
    Private _Position As Long
    Private _Timer As Timer

    Public Sub New(FilePath As String)
        Me.FilePath = FilePath
    End Sub

    Public Sub Start()
        _Position = If(File.Exists(FilePath), New FileInfo(FilePath).Length, 0)
        _Timer = New Timer(AddressOf ReadNewLines, Nothing, 200, Timeout.Infinite)
    End Sub

    Private Sub ReadNewLines(State As Object)
        Try
            If File.Exists(FilePath) Then
                Using Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    ' A file cut short or replaced starts over.
                    If Stream.Length < _Position Then _Position = 0
                    Stream.Position = _Position
                    Dim Text As String = New StreamReader(Stream).ReadToEnd()
                    Dim Complete As Integer = Text.LastIndexOf(vbLf) + 1
                    _Position += System.Text.Encoding.UTF8.GetByteCount(Text.Substring(0, Complete))
                    For Each CallLine As String In Text.Substring(0, Complete).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        Report(CallLine.TrimEnd(ChrW(13)))
                    Next
                End Using
            End If
        Finally
            _Timer?.Change(200, Timeout.Infinite)
        End Try
    End Sub

    ' "number,name,line": the name may itself hold commas; a line without a line number is not a call.
    Private Sub Report(CallLine As String)
        Dim Fields As String() = CallLine.Split(","c)
        Dim Line As Integer
        If Fields.Length < 3 OrElse Not Integer.TryParse(Fields(Fields.Length - 1).Trim, Line) Then Return
        RaiseEvent CallReceived(Fields(0).Trim, String.Join(",", Fields, 1, Fields.Length - 2).Trim, Line)
    End Sub

    Public Sub [Stop]()
        Dim Stopped As Timer = _Timer
        _Timer = Nothing
        Stopped?.Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class
