Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json


Public Class JsonHelper
    Private _Json As JObject

    Public Sub New(JsonData As String)
        ' JObject.Parse throws unless the text is a single JSON object.
        _Json = JObject.Parse(JsonData)
    End Sub

    Public Function GetValue(Key As String) As Object
        ' A missing key makes Property return Nothing, so reading Value throws.
        Return _Json.Property(Key).Value
    End Function

    Public Shared Function Serialize(Obj As Object) As String
        Return JsonConvert.SerializeObject(Obj)
    End Function

    Public Shared Function SerializeWithLoopHandling(Obj As Object) As String
        Return JsonConvert.SerializeObject(Obj, Formatting.Indented, New JsonSerializerSettings With {.ReferenceLoopHandling = ReferenceLoopHandling.Serialize})
    End Function

    Public Shared Function Deserialize(Obj As String) As Object
        ' Without a target type the result is a JObject, JArray or JValue, not a typed object.
        Return JsonConvert.DeserializeObject(Obj)
    End Function

    ''' <summary>
    ''' Only three shapes are converted, and any other input gives an empty array. A list becomes
    ''' [{"id":key,"value":value}], a single pair becomes [{key:value}], and a table gives one
    ''' object per row.
    ''' </summary>
    Public Shared Function ConvertToJArray(Obj As Object) As JArray
        Dim arr As New JArray
        If TypeOf Obj Is List(Of KeyValuePair(Of String, String)) Then
            For Each item In DirectCast(Obj, List(Of KeyValuePair(Of String, String)))
                Dim x As New JObject
                x.Add("id", item.Key)
                x.Add("value", item.Value)
                arr.Add(x)
            Next
        ElseIf TypeOf Obj Is KeyValuePair(Of String, String) Then
            Dim item As KeyValuePair(Of String, String) = DirectCast(Obj, KeyValuePair(Of String, String))
            Dim x As New JObject
            x.Add(item.Key, item.Value)
            arr.Add(x)
        ElseIf TypeOf Obj Is DataTable Then
            For Each dr As DataRow In TryCast(Obj, DataTable).Rows
                Dim x As New JObject
                For Each c As DataColumn In TryCast(Obj, DataTable).Columns
                    ' Names are lower-cased, so columns such as "Name" and "NAME" collide, and
                    ' JObject.Add throws on the duplicate. Values are written as strings, and
                    ' DBNull becomes "".
                    x.Add(c.ColumnName.ToString.ToLower, If(IsDBNull(dr(c)), String.Empty, dr(c).ToString))
                Next
                arr.Add(x)
            Next
        End If

        Return arr
    End Function

    ''' <summary>
    ''' Check stays true while the writer has at most maxDepth objects open. The root object counts
    ''' as depth 1, and arrays are not counted.
    ''' </summary>
    Public Shared Function SerializeObjectToDepth(obj As Object, maxDepth As Integer) As String
        Using sw As New System.IO.StringWriter()
            Using jsonWriter = New CustomJsonTextWriter(sw)
                Dim Check As System.Func(Of Boolean) = Function()
                                                           Return jsonWriter.CurrentDepth <= maxDepth
                                                       End Function
                Dim contractResolver = New CustomContractResolverSkipLevels(Check)
                Dim serializer = New JsonSerializer
                With serializer
                    .ContractResolver = contractResolver
                    ' Reference loops are skipped rather than followed.
                    .ReferenceLoopHandling = ReferenceLoopHandling.Ignore
                End With
                serializer.ReferenceLoopHandling = ReferenceLoopHandling.Ignore
                serializer.Serialize(jsonWriter, obj)
            End Using
            Return sw.ToString()
        End Using
    End Function

    Public Shared Function SerializeObjectWithoutProperties(obj As Object, PropertiesToSkip As List(Of String)) As String
        Using sw As New System.IO.StringWriter()
            Using jsonWriter = New CustomJsonTextWriter(sw)
                Dim contractResolver = New CustomContractResolverSkipProperties(PropertiesToSkip)
                Dim serializer = New JsonSerializer
                With serializer
                    .ContractResolver = contractResolver
                    .ReferenceLoopHandling = ReferenceLoopHandling.Ignore
                End With
                serializer.Serialize(jsonWriter, obj)
            End Using
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Walks the tree depth first. A matching value is still searched, so nested matches follow
    ''' their parent in matches, which must not be Nothing.
    ''' </summary>
    Public Shared Sub FindTokens(containerToken As JToken, name As String,
                             ByRef matches As List(Of JToken))
        If containerToken.Type = JTokenType.Object Then
            For Each child As JProperty In containerToken.Children(Of JProperty)()
                If child.Name = name Then
                    matches.Add(child.Value)
                End If
                FindTokens(child.Value, name, matches)
            Next
        ElseIf containerToken.Type = JTokenType.Array Then
            For Each child In containerToken.Children
                FindTokens(child, name, matches)
            Next
        End If
    End Sub

End Class

''' <summary>
''' CurrentDepth counts only open objects, because array starts and ends are not overridden.
''' </summary>
Public Class CustomJsonTextWriter
    Inherits JsonTextWriter

    Public Property CurrentDepth As Integer
    Public Sub New(ByVal textWriter As System.IO.TextWriter)
        MyBase.New(textWriter)
    End Sub
    Public Overrides Sub WriteStartObject()
        CurrentDepth += 1
        MyBase.WriteStartObject()
    End Sub
    Public Overrides Sub WriteEndObject()
        CurrentDepth += -1
        MyBase.WriteEndObject()
    End Sub
End Class
