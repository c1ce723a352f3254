' Stands in for the DevComponents DotNetBar library (not served by any registry): the corner kinds of an ElementStyle.
Namespace DevComponents.DotNetBar

    Public Enum eCornerType
        Square
        Rounded
    End Enum

End Namespace
