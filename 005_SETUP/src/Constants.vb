''' <summary>
''' Holds the setup module's display name and a numeric version constant.
''' </summary>
Public Class Constants

    Public Const ModuleName = "RalroVex Setup"
    Public Const CurrentVersion = 2

End Class
