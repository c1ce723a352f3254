' Shared, stateless helpers for string cleanup, path formatting, SQL quote escaping, database null
' mapping, URL-to-link conversion, ODBC source listing and holiday lookup. CheckDbNull and
' MakeDbNull mirror each other: the first turns Nothing or DBNull into a caller default when
' reading, and the second turns a caller sentinel into DBNull when writing. TryGetValue builds on
' CheckDbNull, AppPath on FormatPath, and MakeHtmlLink runs the two URL patterns below in a fixed
' order.
Imports System.Threading
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Class Utilities
    Public Const HTMLRegex As String = "http://([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&amp;\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?"
    Public Const HTTPSRegex As String = "https://([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&amp;\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?"
    Public Const HREFRegex As String = "((&quot;|')[a-z0-9\/\.\?\=\&amp;]*(\.htm|\.asp|\.php|\.jsp)[a-z0-9\/\.\?\=\&amp;]*(&quot;|'))|(href=*?[a-z0-9\/\.\?\=\&amp;&quot;']*)"


    Public Shared Function AppPath() As String
        Return FormatPath(AppDomain.CurrentDomain.BaseDirectory)
    End Function


    Public Shared Function RemoveNonNumeric(ByVal Input As String) As String
        Return Regex.Replace(Input, "[^\d]", "")
    End Function

    ''' <summary>
    ''' The ASCII encoding's default fallback replaces each non-ASCII character with "?" rather than
    ''' dropping it, so "café" becomes "caf?".
    ''' </summary>
    Public Shared Function RemoveNonAscii(ByVal Input As String) As String
        Return Text.Encoding.ASCII.GetString(Text.Encoding.ASCII.GetBytes(Input))
    End Function

    ''' <summary>
    ''' The lazy .*? stops at the first &gt;, so each tag is removed on its own; . does not match a
    ''' newline, so a tag split across lines stays.
    ''' </summary>
    Public Shared Function RemoveHTMLTags(ByVal Input As String) As String
        Return Regex.Replace(Input, "<.*?>", "")
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside a single-quoted SQL literal, e.g. it's becomes it''s.
    ''' </summary>
    Public Shared Function Parameter(Input As String) As String
        Return Input.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Lowercasing first matters because ToTitleCase leaves all-uppercase words untouched; "HELLO
    ''' WORLD" becomes "Hello World".
    ''' </summary>
    Public Shared Function ToProperCase(ByVal Input As String) As String
        Dim culture As TextInfo = New CultureInfo("en-US", False).TextInfo
        Return culture.ToTitleCase(Input.ToLower())
    End Function

    ''' <summary>
    ''' Adds a backslash only when missing, so "C:\App" and "C:\App\" both give "C:\App\"; Path must
    ''' be non-empty for Substring.
    ''' </summary>
    Public Shared Function FormatPath(ByVal Path As String) As String
        Return CType(IIf(Path.Substring(Path.Length - 1, 1) = "\", Path, Path & "\"), String)
    End Function

    ''' <summary>
    ''' If any key on the way is missing, OpenSubKey returns Nothing, the next call throws, and the
    ''' empty Catch leaves the list empty instead of raising an error.
    ''' </summary>
    Public Shared Function GetODBCs() As List(Of String)
        Dim odbcs As New List(Of String)
        Try
            Dim key As RegistryKey
            key = Registry.LocalMachine.OpenSubKey("Software")
            key = key.OpenSubKey("ODBC")
            key = key.OpenSubKey("ODBC.INI")
            key = key.OpenSubKey("ODBC Data Sources")

            For Each odbcKey As String In key.GetValueNames()
                odbcs.Add(odbcKey)
            Next

            key.Close()
        Catch
        End Try
        odbcs.Sort()
        Return odbcs
    End Function

    Public Shared Function MakeHtmlLink(ByVal Input As String) As String
        Dim r As New Regex(HTTPSRegex, RegexOptions.IgnoreCase)
        Dim matches As MatchCollection = r.Matches(Input)
        For Each match As Match In matches
            Input = Input.Replace(match.Value, "<a href='" & match.Value & "' target='_Blank'>" & match.Value & "</a>")
        Next
        r = New Regex(HTMLRegex, RegexOptions.IgnoreCase)
        matches = r.Matches(Input)
        For Each match As Match In matches
            Input = Replace(Replace(Input.Replace(match.Value, "<a href='" & match.Value & "' target='_Blank'>" & match.Value & "</a>"), "http://", "https://"), "www.", "")
        Next
        Return Input
    End Function

    ''' <summary>
    ''' The case-insensitive check gates the call, but the marker passed on is lowercase "href="
    ''' after spaces are stripped; quotes are then removed from ParseHelper.GetStringBetween's
    ''' result.
    ''' </summary>
    Public Shared Function GetHrefLink(ByVal Input As String) As String
        Dim retVal As String = String.Empty
        If Input.ToLower.Contains("href") Then
            retVal = ParseHelper.GetStringBetween(Input.Replace(" ", ""), "href=", ">").Replace("""", "").Replace("'", "").Trim
        End If
        Return retVal
    End Function

    Public Shared Function CheckDbNull(ByVal Value As Object, ByVal IfDbNullValue As Object) As Object
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return IfDbNullValue
        Else
            Return Value
        End If
    End Function

    ''' <summary>
    ''' Write-side mirror of CheckDbNull: MakeDbNull(0, 0) gives DBNull.Value and MakeDbNull(5, 0)
    ''' gives 5; the Object = is resolved at run time.
    ''' </summary>
    Public Shared Function MakeDbNull(ByVal Value As Object, ByVal IfDbNullValue As Object) As Object
        If Value Is Nothing OrElse Value = IfDbNullValue Then
            Return DBNull.Value
        Else
            Return Value
        End If
    End Function

    ''' <summary>
    ''' Uses the same run-time Object comparison as MakeDbNull, e.g. ReplaceIf(0, 0, 1) gives 1.
    ''' </summary>
    Public Shared Function ReplaceIf(ByVal CurrentValue As Object, ByVal IfValue As Object, ByVal IfResultValue As Object) As Object
        If CurrentValue = IfValue Then
            Return IfResultValue
        Else
            Return CurrentValue
        End If
    End Function

    Public Shared Function Truncate(ByVal Value As String, ByVal Length As Integer) As String
        Return Truncate(Value, Length, False)
    End Function

    ''' <summary>
    ''' Null or empty input returns unchanged. The ellipsis is added after cutting, so
    ''' Truncate("abcdef", 4, True) gives "abcd...", seven characters.
    ''' </summary>
    Public Shared Function Truncate(ByVal Value As String, ByVal Length As Integer, ByVal ShowEllipsis As Boolean) As String
        If Not String.IsNullOrEmpty(Value) Then
            If Value.Length > Length Then
                Value = Value.Substring(0, Length)
                If ShowEllipsis Then Value &= "..."
            End If
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Picks a hard-coded list by the current culture's exact name; any other culture, including
    ''' neutral "en", gets an empty list.
    ''' </summary>
    Public Shared Function HolidayList() As List(Of Date)
        Dim ReturnValue As New List(Of Date)
        Select Case System.Globalization.CultureInfo.CurrentCulture.Name
            Case "en-US", "es-US"
                ReturnValue.AddRange({CDate("2014-11-27"), CDate("2014-12-25"), CDate("2015-01-01"), CDate("2015-05-25"), CDate("2015-07-04"), CDate("2015-09-07"), CDate("2015-11-26"), CDate("2015-12-25"), CDate("2016-01-01"), CDate("2016-05-30"), CDate("2016-07-04"), CDate("2016-09-05"), CDate("2016-11-24"), CDate("2016-12-25"), CDate("2017-01-01"), CDate("2017-05-29"), CDate("2017-07-04"), CDate("2017-09-04"), CDate("2017-11-23"), CDate("2017-12-25"), CDate("2018-01-01"), CDate("2018-05-28"), CDate("2018-07-04"), CDate("2018-09-03"), CDate("2018-11-22"), CDate("2018-12-25"), CDate("2019-01-01"), CDate("2019-05-27"), CDate("2019-07-04"), CDate("2019-09-02"), CDate("2019-11-28"), CDate("2019-12-25"), CDate("2020-01-01"), CDate("2020-05-25"), CDate("2020-07-04"), CDate("2020-09-07"), CDate("2020-11-26"), CDate("2020-12-25"), CDate("2021-01-01"), CDate("2021-05-31"), CDate("2021-07-04"), CDate("2021-09-06"), CDate("2021-11-25"), CDate("2021-12-25"), CDate("2022-01-01"), CDate("2022-05-30"), CDate("2022-07-04"), CDate("2022-09-05"), CDate("2022-11-24"), CDate("2022-12-25"), CDate("2023-01-01"), CDate("2023-05-29"), CDate("2023-07-04"), CDate("2023-09-04"), CDate("2023-11-23"), CDate("2023-12-25"), CDate("2024-01-01"), CDate("2024-05-27"), CDate("2024-07-04"), CDate("2024-09-02"), CDate("2024-11-28"), CDate("2024-12-25"), CDate("2025-01-01"), CDate("2025-05-26"), CDate("2025-07-04"), CDate("2025-09-01"), CDate("2025-11-27"), CDate("2025-12-25"), CDate("2026-01-01"), CDate("2026-05-25"), CDate("2026-07-04"), CDate("2026-09-07"), CDate("2026-11-26"), CDate("2026-12-25")})
            Case "en-CA", "fr-CA"
                ReturnValue.AddRange({CDate("2014-10-13"), CDate("2014-12-25"), CDate("2015-01-01"), CDate("2015-07-01"), CDate("2015-09-07"), CDate("2015-10-12"), CDate("2015-12-25"), CDate("2016-01-01"), CDate("2016-07-01"), CDate("2016-09-05"), CDate("2016-10-10"), CDate("2016-12-25"), CDate("2017-01-01"), CDate("2017-07-01"), CDate("2017-09-04"), CDate("2017-10-09"), CDate("2017-12-25"), CDate("2018-01-01"), CDate("2018-07-01"), CDate("2018-09-03"), CDate("2018-10-08"), CDate("2018-12-25"), CDate("2019-01-01"), CDate("2019-07-01"), CDate("2019-09-02"), CDate("2019-10-14"), CDate("2019-12-25"), CDate("2020-01-01"), CDate("2020-07-01"), CDate("2020-09-07"), CDate("2020-10-12"), CDate("2020-12-25"), CDate("2021-01-01"), CDate("2021-07-01"), CDate("2021-09-06"), CDate("2021-10-11"), CDate("2021-12-25"), CDate("2022-01-01"), CDate("2022-07-01"), CDate("2022-09-05"), CDate("2022-10-10"), CDate("2022-12-25"), CDate("2023-01-01"), CDate("2023-07-01"), CDate("2023-09-04"), CDate("2023-10-09"), CDate("2023-12-25"), CDate("2024-01-01"), CDate("2024-07-01"), CDate("2024-09-02"), CDate("2024-10-14"), CDate("2024-12-25"), CDate("2025-01-01"), CDate("2025-07-01"), CDate("2025-09-01"), CDate("2025-10-13"), CDate("2025-12-25"), CDate("2026-01-01"), CDate("2026-07-01"), CDate("2026-09-07"), CDate("2026-10-12"), CDate("2026-12-25")})
        End Select
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Start without an argument passes Nothing to the delegate, and the new thread is a foreground
    ''' thread, so it keeps the process alive until it finishes.
    ''' </summary>
    Public Shared Sub RunAsync(ByVal AsyncSub As ParameterizedThreadStart)
        Dim t As New Thread(AsyncSub)
        t.Start()
    End Sub

    ''' <summary>
    ''' A missing column and a DBNull cell both return DefaultValue, so optional columns can be read
    ''' without checking the schema.
    ''' </summary>
    Public Shared Function TryGetValue(ByVal Row As DataRow, ByVal ColumnName As String, ByVal DefaultValue As Object) As Object
        If Not Row.Table.Columns.Contains(ColumnName) Then Return DefaultValue
        Return CheckDbNull(Row(ColumnName), DefaultValue)
    End Function

    ''' <summary>
    ''' Max is exclusive, so GetRandom(1, 6) returns 1 to 5; Min greater than Max throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function GetRandom(Min As Integer, Max As Integer) As Integer
        Dim Generator As Random = New Random()
        Return Generator.Next(Min, Max)
    End Function

End Class
