Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Public Class CustomContractResolverSkipProperties
    Inherits DefaultContractResolver

    ''' <summary>
    ''' Held by reference and matched with List.Contains, so names must equal the JSON property name
    ''' exactly, case included, and later changes to the caller's list affect serialization.
    ''' </summary>
    Private ReadOnly _SkipPropertyList As List(Of String)

    Public Sub New(ByVal SkipPropertyList As List(Of String))
        _SkipPropertyList = SkipPropertyList

    End Sub
    Protected Overrides Function CreateProperty(member As MemberInfo, memberSerialization As MemberSerialization) As JsonProperty
        Dim prop As JsonProperty = MyBase.CreateProperty(member, memberSerialization)

        ' The base predicate is chained, not replaced: a property is skipped when that predicate
        ' exists and returns False, or when its JSON name is in the skip list.
        Dim defaultPredicate = prop.ShouldSerialize
        prop.ShouldSerialize =
                Function(obj)
                    If (Not (defaultPredicate Is Nothing OrElse defaultPredicate(obj))) OrElse
                        (_SkipPropertyList.Contains(prop.PropertyName)) Then Return False

                    Return True
                End Function

        Return prop
    End Function
End Class
