' Extension helpers used across the program: quote escaping for SQL text, digit filtering, DataRow
' lookup with a fallback, Boolean-to-Integer conversion, in-place shuffling, copying through a
' JSON round trip and token search. Digit filtering, DBNull handling and token search pass their
' work to Utilities or JsonHelper. Every Shuffle call draws from the one module-level Random.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module Extensions

    ''' <summary>
    ''' One instance is shared by every Shuffle call instead of a new Random being made for each
    ''' call.
    ''' </summary>
    Private Randomizer As New Random

#Region "Code Functions"
    <Extension()>
    Public Function toParam(Input As String) As String
        ' Doubles each single quote, so O'Brien becomes O''Brien for use inside a quoted SQL
        ' literal.
        Return Input.Replace("'", "''")
    End Function
    <Extension()>
    Public Function RemoveNonNumeric(Input As String) As String
        Return Utilities.RemoveNonNumeric(Input)
    End Function
    <Extension()> Public Function TryGetValue(Row As DataRow, ColumnName As String, DefaultValue As Object)
        ' A missing column returns DefaultValue instead of throwing, and Utilities.CheckDbNull
        ' gets the same default for the value that is present.
        If Not Row.Table.Columns.Contains(ColumnName) Then Return DefaultValue
        Return Utilities.CheckDbNull(Row(ColumnName), DefaultValue)
    End Function
    <Extension()>
    Public Function toInteger(bool As Boolean) As Integer
        ' True gives 1 and False gives 0.
        Return Convert.ToInt32(bool)
    End Function

    <Extension()>
    Public Sub Shuffle(Of T)(list As IList(Of T))
        Dim n = list.Count
        ' Fisher-Yates: n moves down from the last index, and each slot is swapped with a random
        ' index in 0..n, which may be n itself. With 3 items, the first pass has n=2 and k in
        ' 0..2.
        While n > 1
            n -= 1
            Dim k = Randomizer.Next(n + 1)
            Dim value = list(k)
            list(k) = list(n)
            list(n) = value
        End While
    End Sub

    <Extension()>
    Public Function Clone(Of T)(source As T) As T
        If ReferenceEquals(source, Nothing) Then
            Return Nothing
        End If
        ' Reference loops are skipped and nulls are dropped. Type names are written where the
        ' runtime type differs from the declared one, so derived objects come back as their own
        ' type.
        Dim settings As New JsonSerializerSettings With {
    .ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
    .NullValueHandling = NullValueHandling.Ignore,
    .TypeNameHandling = TypeNameHandling.Auto,
    .MissingMemberHandling = MissingMemberHandling.Ignore
}
        ' Only state that Json.NET can write and read back survives the copy.
        Dim JsonStr = JsonConvert.SerializeObject(source, Formatting.None, settings)
        Return JsonConvert.DeserializeObject(Of T)(JsonStr, settings)
    End Function


    <Extension()>
    Public Function FindTokens(containerToken As JToken, name As String) As List(Of JToken)
        Dim RtnList As New List(Of JToken)
        ' JsonHelper fills the list that is passed in.
        JsonHelper.FindTokens(containerToken, name, RtnList)
        Return RtnList
    End Function

#End Region


End Module
