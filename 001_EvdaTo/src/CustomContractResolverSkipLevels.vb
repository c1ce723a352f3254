Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Public Class CustomContractResolverSkipLevels
    Inherits DefaultContractResolver

    ''' <summary>
    ''' Called once for each property about to be written, so its answer can change during one
    ''' serialization run; while it returns False, no property is written at all.
    ''' </summary>
    Private ReadOnly _includeProperty As Func(Of Boolean)

    Public Sub New(ByVal includeProperty As Func(Of Boolean))
        _includeProperty = includeProperty
    End Sub

    Protected Overrides Function CreateProperty(member As MemberInfo, memberSerialization As MemberSerialization) As JsonProperty
        Dim prop As JsonProperty = MyBase.CreateProperty(member, memberSerialization)

        ' The base predicate, which may be Nothing, is wrapped rather than replaced: a property is
        ' written only if includeProperty returns True, the base predicate is absent or returns
        ' True, and the JSON name is not "UniqueID".
        Dim defaultPredicate = prop.ShouldSerialize
        prop.ShouldSerialize =
                Function(obj)
                    If _
                            Not _includeProperty() OrElse
                            Not (defaultPredicate Is Nothing OrElse defaultPredicate(obj)) OrElse
                            (prop.PropertyName = "UniqueID") Then Return False

                    Return True
                End Function

        Return prop
    End Function
End Class
