' Stands in for the DevComponents DotNetBar library (not served by any registry): the colour-scheme parts a style colour can follow.
Namespace DevComponents.DotNetBar

    Public Enum eColorSchemePart
        None
        PanelBackground
        PanelBackground2
        PanelText
        PanelBorder
    End Enum

End Namespace
