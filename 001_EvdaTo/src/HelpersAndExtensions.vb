''' <summary>
''' Json.NET customisations: a text writer that counts how deeply the current object is nested, and
''' two contract resolvers that hide properties by wrapping each property's existing serialize
''' predicate with extra conditions. Because that predicate runs for each value at write time, the
''' level-skipping resolver's parameterless callback can consult live state such as a writer's
''' CurrentDepth.
''' </summary>
Public Class CustomJsonTextWriter : Inherits Newtonsoft.Json.JsonTextWriter
    Public Sub New(textWriter As IO.TextWriter)
        MyBase.New(textWriter)
    End Sub
    Public Property CurrentDepth As Integer
    Public Overrides Sub WriteStartObject()
        ' Raised before the opening brace and lowered before the closing one, so properties of a
        ' root object are written at depth 1 and those of a nested object at 2.
        CurrentDepth += 1 : MyBase.WriteStartObject()
    End Sub
    Public Overrides Sub WriteEndObject()
        CurrentDepth -= 1 : MyBase.WriteEndObject()
    End Sub
End Class
Public Class CustomContractResolverSkipLevels : Inherits Newtonsoft.Json.Serialization.DefaultContractResolver
    Private ReadOnly _includeProperty As Func(Of Boolean)
    Public Sub New(includeProperty As Func(Of Boolean))
        _includeProperty = includeProperty
    End Sub
    Protected Overrides Function CreateProperty(member As System.Reflection.MemberInfo, memberSerialization As Newtonsoft.Json.MemberSerialization) As Newtonsoft.Json.Serialization.JsonProperty
        Dim prop = MyBase.CreateProperty(member, memberSerialization)
        Dim defaultPredicate = prop.ShouldSerialize
        ' UniqueID is always dropped, whatever the callback returns, and any predicate Json.NET
        ' already set must still pass.
        prop.ShouldSerialize = Function(obj) _includeProperty() AndAlso (defaultPredicate Is Nothing OrElse defaultPredicate(obj)) AndAlso prop.PropertyName <> "UniqueID"
        Return prop
    End Function
End Class
Public Class CustomContractResolverSkipProperties : Inherits Newtonsoft.Json.Serialization.DefaultContractResolver
    Private ReadOnly _SkipPropertyList As List(Of String)
    Public Sub New(SkipPropertyList As List(Of String))
        _SkipPropertyList = SkipPropertyList
    End Sub
    Protected Overrides Function CreateProperty(member As System.Reflection.MemberInfo, memberSerialization As Newtonsoft.Json.MemberSerialization) As Newtonsoft.Json.Serialization.JsonProperty
        Dim prop = MyBase.CreateProperty(member, memberSerialization)
        Dim defaultPredicate = prop.ShouldSerialize
        ' Matches the JSON property name case-sensitively, and any predicate Json.NET already set
        ' must still pass.
        prop.ShouldSerialize = Function(obj) (defaultPredicate Is Nothing OrElse defaultPredicate(obj)) AndAlso Not _SkipPropertyList.Contains(prop.PropertyName)
        Return prop
    End Function
End Class
