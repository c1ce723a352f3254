' Stands in for the DevComponents DotNetBar library (not served by any registry): the drawing style of a control.
Namespace DevComponents.DotNetBar

    Public Enum eDotNetBarStyle
        StyleManagerControlled
    End Enum

End Namespace
