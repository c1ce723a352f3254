Option Explicit On
Option Infer On

Imports System

Imports Newtonsoft.Json

''' <summary>
''' Can be placed only on properties. It carries no data, so any effect depends on code that checks
''' for it.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class ExcludeFromApiResponseAttribute : Inherits Attribute
End Class
