''' <summary>
''' Holds fixed web addresses as public string constants, so callers share one place for them. Each
''' is a Const whose value is compiled into the code that uses it, so changing one means rebuilding
''' that code. Two of the addresses use plain http.
''' </summary>
Public Class URLConstants

    Public Const BOLTONTECHNOLOGY = "https://vendor.example"
    Public Const INSPECTION = "https://inspect.example"
    Public Const VEHIST = "https://vehicle-history.example"
    Public Const BLOG = "https://blog.vendor.example"
    Public Const LP = "https://lp.vendor.example"
    Public Const ACCOUNT = "https://account.vendor.example"
    Public Const SHOPWEBSITE = "http://shopweb.vendor.example"
    Public Const TOYOUANDME = "https://short.example"
    Public Const VEHTIME = "https://vehicle-time.example"
    Public Const REVEIWME = "https://review.example"
    Public Const THE14 = "https://fourteen.example"
    Public Const DOCS = "https://vendor.example/docs"

    Public Const DOWNLOAD = "http://download.vendor.example"
    Public Const DOWNLOAD_SECURE = "https://images.vendor.example"

End Class
