''' <summary>
''' Turns a DataTable into CSV text: a header line of column names, then one line per row. Each
''' field is wrapped in the qualifier with any embedded qualifiers doubled, fields are joined by the
''' delimiter, and each line ends with Environment.NewLine. The short overload uses a comma, a
''' double quote and newline removal.
''' </summary>
Public Class DataHelper
    Public Shared Function DatatableToCSV(Table As DataTable)
        Return DatatableToCSV(Table, ",", """", True)
    End Function

    Public Shared Function DatatableToCSV(Table As DataTable, Delimiter As String, Qualifier As String, RemoveNewLines As Boolean)
        Dim sb As New System.Text.StringBuilder

        For i = 0 To Table.Columns.Count - 1
            Dim c As String = Table.Columns(i).ColumnName
            If Not String.IsNullOrEmpty(Qualifier) Then c = c.Replace(Qualifier, Qualifier & Qualifier)
            sb.Append(Qualifier & c & Qualifier)
            sb.Append(If(i = Table.Columns.Count - 1, Environment.NewLine, Delimiter))
        Next

        For Each r As DataRow In Table.Rows
            For i = 0 To Table.Columns.Count - 1
                Dim t As String = CheckDbNull(r(i), String.Empty)
                ' Only CR LF pairs are replaced, and a lone LF stays inside the field.
                If RemoveNewLines Then
                    t = t.Replace(vbNewLine, " ")
                End If
                ' Doubling the qualifier turns a"b into "a""b" with the default quote.
                If Not String.IsNullOrEmpty(Qualifier) Then t = t.Replace(Qualifier, Qualifier & Qualifier)
                sb.Append(Qualifier & t & Qualifier)
                sb.Append(If(i = Table.Columns.Count - 1, Environment.NewLine, Delimiter))
            Next
        Next

        Return sb.ToString
    End Function

End Class
