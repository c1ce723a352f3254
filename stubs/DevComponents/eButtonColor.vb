' Stands in for the DevComponents DotNetBar library (not served by any registry): the colour tables of ButtonX.
Namespace DevComponents.DotNetBar

    Public Enum eButtonColor
        OrangeWithBackground
    End Enum

End Namespace
