' Stands in for the DevComponents DotNetBar library (not served by any registry): the style names StyleManager takes.
Namespace DevComponents.DotNetBar

    Public Enum eStyle
        Office2010Silver
        Office2010Black
    End Enum

End Namespace
