' Gives ShopManagementCymeRio, a subclass of ShopManagement, a public parameterless constructor
' that adds no setup of its own.
Imports System.Web.Script.Serialization
Imports System.Drawing.Drawing2D
Imports EvdaTo.BaseClasses
Imports Newtonsoft.Json
Imports System.Drawing.Printing
Imports System.Web
Imports System.Security.Cryptography
Imports MessagingToolkit.Barcode
Imports System.Xml.XPath
Imports System.ServiceProcess
Imports EvdaTo.BaseClasses.BasePopup
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports EvdaTo.CashMemo
Imports System.Net.Mail

Partial Public Class ShopManagementCymeRio : Inherits ShopManagement

    ''' <summary>
    ''' Every new instance is set up only by ShopManagement's parameterless constructor, which
    ''' MyBase.New() runs before the empty body.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub

End Class
