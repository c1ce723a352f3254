' Describes a seasonal or weather-related upsell with an ID, title, description and a key that
' groups it. The nested structure lists the allowed key strings.
Imports System.Web.Script.Serialization

Public Class UpsellItem
    Public Property ID As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property Key As String = String.Empty

    ''' <summary>
    ''' These constants are the only key values defined here; Key is a plain string, so any other
    ''' text can still be assigned to it.
    ''' </summary>
    Public Structure UpsellKey
        Public Const Fall = "fall_checks"
        Public Const Summer = "summer_checks"
        Public Const Winter = "winter_checks"
        Public Const Spring = "spring_checks"
        Public Const Rain = "rain_checks"
        Public Const Snow = "snow_checks"
        Public Const Heat = "heat_checks"
        Public Const Cold = "cold_checks"

    End Structure

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This overload sets only the ID and leaves the other text fields empty.
    ''' </summary>
    Public Sub New(ID As String)
        Me.ID = ID
    End Sub

    Public Sub New(ID As String, Title As String, Description As String, Key As String)
        Me.ID = ID
        Me.Title = Title
        Me.Description = Description
        Me.Key = Key
    End Sub

    ''' <summary>
    ''' This overload suits items not yet given an ID, which stays an empty string.
    ''' </summary>
    Public Sub New(Title As String, Description As String, Key As String)
        Me.Title = Title
        Me.Description = Description
        Me.Key = Key
    End Sub

End Class
