' Declares the ANSI shell32 ExtractAssociatedIconA entry point, which returns an icon handle for a
' path and takes the index by reference.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text

<SuppressUnmanagedCodeSecurity()>
Friend Module SafeNativeMethods

    Public Declare Ansi Function ExtractAssociatedIconA Lib "shell32.dll" (ByVal hInst As HandleRef,
                   ByVal iconPath As StringBuilder,
                   ByRef index As UShort) As IntPtr

End Module
