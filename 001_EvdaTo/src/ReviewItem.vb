''' <summary>
''' Models online reviews from Google or Facebook: a summary with an average rating, a rating count
''' and a list of detail entries, each holding one reviewer's rating, name, text and date. The
''' detail setters strip non-ASCII characters when a value is assigned. Google text that contains "
''' ...More" is also passed through ParseHelper.GetStringFrom, so Source must be set before
''' ReviewText for that step to apply. A detail can render as plain text, a bracketed rating tag,
''' star characters or an HTML table with inline images. Two details compare equal on name, rating
''' and the first 3,900 characters of text.
''' </summary>
Public Class ReviewItem
    Enum ReviewSource
        Google
        Facebook
    End Enum

    Public Property Source As ReviewSource
    Public Property AverageRating As Decimal
    Public Property TotalRatings As Integer
    Public Property ReviewDetails As New List(Of ReviewDetailItem)

    ''' <summary>
    ''' Both known sources use a 5-point scale; any other Source value gives 0.
    ''' </summary>
    Public Function RatingMaxValue() As Integer
        Dim ReturnValue As Integer = 0
        Select Case Source
            Case ReviewSource.Google
                ReturnValue = 5
            Case ReviewSource.Facebook
                ReturnValue = 5
        End Select
        Return ReturnValue
    End Function


    Class ReviewDetailItem

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Setting Source here, before ReviewText is assigned, lets the Google-specific handling in
        ''' the ReviewText setter run.
        ''' </summary>
        Public Sub New(ByVal Source As ReviewSource)
            Me.Source = Source
        End Sub

        Public Property Source As ReviewSource
        Public Property RatingValue As Integer = 0

        ''' <summary>
        ''' Starts as an empty string, so Person returns "" rather than Nothing until it is
        ''' assigned.
        ''' </summary>
        Private Property _Person As String = String.Empty
        Public Property Person As String
            Get
                Return _Person
            End Get

            Set(value As String)
                ' Removes every run of characters outside the 0–127 range. For example, "José ✓"
                ' becomes "Jos ". Assigning Nothing throws, because Regex.Replace rejects a null
                ' input.
                _Person = Text.RegularExpressions.Regex.Replace(value, "[^\u0000-\u007F]+", String.Empty)
            End Set
        End Property

        Private _ReviewText As String = String.Empty
        Public Property ReviewText As String
            Get
                Return _ReviewText
            End Get

            Set(value As String)
                _ReviewText = Text.RegularExpressions.Regex.Replace(value, "[^\u0000-\u007F]+", String.Empty)
                ' Source is read when the value is assigned, so changing Source later does not
                ' reprocess the stored text. The " ...More" search runs on the already-stripped
                ' text.
                If Source = ReviewSource.Google Then
                    If _ReviewText.Contains(" ...More") Then
                        _ReviewText = ParseHelper.GetStringFrom(_ReviewText, " ...More")
                    End If
                End If
            End Set
        End Property

        Public Property ReviewDate As Date
        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder
            ' Concatenating an enum gives its numeric value, so Google prints as 0 and Facebook as
            ' 1.
            sb.AppendLine("Source: " & Source)
            sb.AppendLine("RatingValue: " & RatingValue)
            sb.AppendLine("Person: " & Person)
            sb.AppendLine("ReviewText: " & ReviewText)
            sb.AppendLine("ReviewDate: " & ReviewDate.ToShortDateString())
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Turns the tags made by RatingToText back into star characters for ratings 1 to 5. Tags
        ''' such as "[0 Stars]" or "[6 Stars]" are left unchanged.
        ''' </summary>
        Public Shared Function TextToStarAscii(ByVal Input As String) As String
            Input = Input.Replace("[1 Star]", "★")
            Input = Input.Replace("[2 Stars]", "★★")
            Input = Input.Replace("[3 Stars]", "★★★")
            Input = Input.Replace("[4 Stars]", "★★★★")
            Input = Input.Replace("[5 Stars]", "★★★★★")
            Return Input
        End Function

        Public Function RatingToText() As String
            ' For example, 1 gives "[1 Star]", 4 gives "[4 Stars]" and 0 gives "[0 Stars]",
            ' matching the singular and plural forms TextToStarAscii looks for.
            Return String.Format("[{0} Star{1}]", RatingValue, If(RatingValue = 1, "", "s"))
        End Function

        Public Function RatingToAscii() As String
            Dim Stars As String = String.Empty
            ' Appends one star per rating point, so 3 gives "★★★"; zero or a negative rating gives
            ' an empty string.
            If RatingValue > 0 Then
                For r As Integer = 0 To RatingValue - 1
                    Stars &= "★"
                Next
            End If

            Return Stars
        End Function

        Public Function ToHtml() As String
            Dim sourceSrc As String = String.Empty
            ' The icons are inline data URIs, so the HTML needs no image files. An unlisted Source
            ' leaves the src attribute empty.
            Select Case Source
                Case ReviewSource.Facebook
                    sourceSrc = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABgAAAAYCAYAAADgdz34AAABCUlEQVRIiWOwCp/SaxU+/a915Iz/1MRW4dP/WkZM62agheEwbBkx7Q8DrQyHYYossI2e+T++YvX/7KaN/3OaN/3Pad703z15HnUsqOjZ8f/V2y//0UFO8ybKLcht3vT/799/GIZTzYLrd19hNZwqFvhlLsIw9PKtF/8XrD/7f+6aM/9D8pZSZkFG/XoMw22jZlIvFeU0b0KxYMH6s9RNpugWzF1zhnILEipW/z9/7dn/89ee/b/94A2KBc9ff4LLnb/2jLw4QHc1LvDr99//DrGzaGfBjXuvyAsiYi3YuPfaII3kUQtGLcBvAamVPikWWEZM+8NgGTGt2zJi2h9qW2AZMe2PRdi0DgBnqqcypDn6KQAAAABJRU5ErkJggg=="
                Case ReviewSource.Google
                    sourceSrc = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABgAAAAYCAYAAADgdz34AAADKElEQVRIia2WSUwTYRTHRw2JF+UgMdEQ9SAc1MSYlEUksbagaFitEEEgVNFqLBKCLC4QBAq0UJZpLYzIIl5KBW0EkRAoIlVo2FwwmhgPaojS0o3pQinleTDQhS7T6Ev+t3m/3/devswMghCs39UlOzX8mshFPjda3cQ9DAiyiWivy9Lwqimqotzx+ZRYk5waBLaZjyGvqrIz5zTcsirAMB+vwEqU7a8uZM7KI0LAEewsiguxRk19BYMQXMurOaVIjlkmArZLRAhoOSWoW7iaV02Wx1MtXsOpQaBIjV9SNqEHXMJVGOa7kJpgdNa8QE/Uq1l3u7X1bKYW5aSruOVs5U3mZ0XUsb/wlLglVWPDIben1xTnSzac6kw4qNmlza5ujFpQe3whh/Fdya896BZueJ/lvyQhWVSXqVZBZAhoUHae20aiZZrNaDcP+oB52A9wTgzIqUGgKs6T/hc4giCIaYLy0zzoA2vRd8VY1HV1+5w9y326GMjt0x/xFE6PNmC9aXl0v8lWsCwLk7s6DB3DcQpLB56SLsAN1gkkO1ZtBeapuOl/FSTU4is2Aj97wUzcjEtBk05HRBDLxS3WFUkD7Fc0HqpwJcgQEBMkNeDL1gkmTvxYgy8NbQX+CNNSM/1wrzMBf8CYdr/fkOuYZJ7OZCtgtOiU1gk+XWk1D/rA/PAeYAzcAJKQBjkjlW9dTeFYaJ8hlFphP0FRp8F6zfVf8ndPSE+vRInpQBLSgCSkQXDnOSiTCQo8wUUi2MJs1/9yXBHab0y3ezBfypWswdcSJjoPd8bqWxEE2ewMzh5v9i98MvfVEX4Rw3EEwP71gn0T+Z7tZRodJSQhDRJ6rxtuv6kVs2SNOZUyLLNkDK3KGimfInelrUaJGZDW9nEdTmXpAH2pd/5tqJtoI0c+o1ucSdwlVJQE18S9QGHhcK/bKHG70/qZx5HRz6+avJWQhDQoHep5vWE1TieZxHZlvyr/ENKZRAh8UnxppVLWxPEIdqyGyY7wAil7lPYiyxDcmWgHJXelrtIHbslLZYLmknF0u9dwx2JLW7bxpx8d5U11UB68EwYiQOy35Q8xryvQ7BNqigAAAABJRU5ErkJggg=="
            End Select

            ' The name is HTML-encoded before it is inserted; the date text is added as it is.
            Dim title As String = Net.WebUtility.HtmlEncode(Person) & " • " & ReviewDate.ToShortDateString
            Dim Stars As String = String.Empty
            If RatingValue > 0 Then
                For r As Integer = 0 To RatingValue - 1
                    Stars &= "<img src='data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABQAAAAUCAYAAACNiR0NAAAByklEQVQ4jc3Sz0sbURAH8NEKVk327S5UjFt3L57qRaQHSylUCkLA/6J4KB5a6EGT1K3+D6mQQ1vQWyhCKW0DWdzNbm5CQfsHaNxNjbvNvpdiI6ngeCgJjZU+f4EdmON8eG++A3AdFVqRJ8yKTl8JtrEMfdSM1qlJ9t0s9FwapIao14oEa0WCYV6auxTmZqGHmmS/CVJT+IFv4eaFwXCNJJpYs6tG9Dl3EBE6fbN7OLR649QWnjFbWGJ2xKAF4ddJkBaEBnMieeYIr2hBeBpavXHf7B5GhM4WWP1AJk8OnreDz+LDFriVVEb3MgOHNecCmENwLxNrlGbVkbZvl5Lqo0o61jgX6hCspAcOdhJDD07dZSmh3t9Nx+o1R+RjtoiVtPLTSynj/wxoJzV011/pP+DubOVWfTupjXET/x2S/JUHhu/lzTNhAABhXmI8sJoT6ZkwXIAuWiBHbbeXk5Hm5PYXWuQIs3CDC/of+0abQ8yQMMgo6M5rq2VdWw0yCjJDaqG7nyJ3uOD3d9IMM0UMXg9iWVftP1P0Usr4t0WtGLyJITNF9LPyYy7o6cqE+1Jdd5NaHAE6/loJQIf3Qp0q67e/ePPKPS7439UxxM3BW6j+Lk4AAAAASUVORK5CYII='/>"
                Next
            End If

            ' Builds a fixed template with placeholders {0} to {3} and fills them all at once with
            ' String.Format below. Any literal brace added to this template would make that call
            ' throw.
            Dim sb As New Text.StringBuilder
            sb.AppendLine("<table style=""width: 100%;"">")
            sb.AppendLine("<tbody>")
            sb.AppendLine("<tr>")
            sb.AppendLine("<td>")
            sb.AppendLine("<table style=""width: 100%;"">")
            sb.AppendLine("<tbody>")
            sb.AppendLine("<tr>")
            sb.AppendLine("<td><img src='{0}'/></td>")
            sb.AppendLine("<td style=""width: 100%;""><p style='font-size:20px;font-family: Segoe UI,Optima,Arial,sans-serif; font-weight: 100;'>{1}</p></td>")
            sb.AppendLine("<td>{2}</td>")
            sb.AppendLine("</tr>")
            sb.AppendLine("</tbody>")
            sb.AppendLine("</table>")
            sb.AppendLine("</td>")
            sb.AppendLine("</tr>")
            sb.AppendLine("<tr>")
            sb.AppendLine("<td><p style='font-size:16px;font-family: Segoe UI,Optima,Arial,sans-serif; font-weight: 100; '>{3}</p></td>")
            sb.AppendLine("</tr>")
            sb.AppendLine("</tbody>")
            sb.AppendLine("</table>")
            Dim ReturnValue As String = sb.ToString
            ' Values go in as format arguments, so braces inside review text or names cannot break
            ' formatting. ReviewText is HTML-encoded only at this point.
            ReturnValue = String.Format(ReturnValue, sourceSrc, title, Stars, Net.WebUtility.HtmlEncode(ReviewText))
            Return ReturnValue
        End Function

        Public Overrides Function Equals(other As Object) As Boolean
            Dim ReturnValue As Boolean = False

            If other IsNot Nothing AndAlso TypeOf other Is ReviewDetailItem Then
                Dim o As ReviewDetailItem = other

                ' Left returns the whole string when it is shorter than 3,900 characters. Texts
                ' that differ only beyond that point still count as equal.
                If Me.Person = o.Person AndAlso Me.RatingValue = o.RatingValue AndAlso (Left(Me.ReviewText, 3900) = Left(o.ReviewText, 3900)) Then
                    ReturnValue = True
                ElseIf Me.Person = "A Google User" Or o.Person = "A Google User" Then
                    If Me.ReviewText.Length > 100 AndAlso (Left(Me.ReviewText, 3900) = Left(o.ReviewText, 3900)) Then
                        ReturnValue = True
                    End If
                End If
            End If

            Return ReturnValue
        End Function
    End Class

End Class
