''' <summary>
''' Holds the web addresses the program uses as shared String constants, so callers refer to one
''' name instead of repeating a literal. None of them ends with a slash, so code that adds a path
''' must supply its own leading slash.
''' </summary>
Public Class URLConstants
    Public Const BOLTONTECHNOLOGY As String = "https://vendor.example"

    Public Const INSPECTION As String = "https://inspection.example"
    Public Const VEHIST As String = "https://carrecords.example"
    Public Const BLOG As String = "https://blog.vendor.example"
    Public Const LP As String = "https://lp.vendor.example"
    Public Const ACCOUNT As String = "https://account.vendor.example"
    Public Const SHOPWEBSITE As String = "http://shopweb.vendor.example"
    Public Const TOYOUANDME As String = "https://shortlink.example"
    Public Const VEHTIME As String = "https://carservicetime.example"
    Public Const REVEIWME As String = "https://feedback.example"
    Public Const THE14 As String = "https://fourteen.example"
    Public Const DOCS As String = "https://vendor.example/docs"
    Public Const DOWNLOAD As String = "http://download.vendor.example"
    Public Const DOWNLOAD_SECURE As String = "https://storage.vendor.example"
End Class
