' Stands in for the DevComponents DotNetBar library (not served by any registry): the border kinds of an ElementStyle.
Namespace DevComponents.DotNetBar

    Public Enum eBorderType
        None
        SingleLine
    End Enum

End Namespace
