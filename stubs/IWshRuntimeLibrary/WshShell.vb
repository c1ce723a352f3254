' Stand-in for the Windows Script Host object model (COM IWshRuntimeLibrary): WshShell.CreateShortcut as EvdaTo's OperatingSystemHelper calls it.
Namespace IWshRuntimeLibrary

    Public Class WshShell
        ''' <summary>
        ''' A shortcut to be written at PathLink by Save.
        ''' </summary>
        Public Function CreateShortcut(PathLink As String) As IWshShortcut
            Return New WshShortcut(PathLink)
        End Function
    End Class

    Public Interface IWshShortcut
        Property TargetPath As String
        Property Arguments As String
        Property Description As String
        Property IconLocation As String
        Property WindowStyle As Integer
        Sub Save()
    End Interface

    ''' <summary>
    ''' Save writes the shortcut as a text file of Name=Value lines; there is no shell link format
    ''' here.
    ''' </summary>
    Friend Class WshShortcut
        Implements IWshShortcut

        Private ReadOnly _FullName As String

        Public Sub New(FullName As String)
            _FullName = FullName
        End Sub

        Public Property TargetPath As String = String.Empty Implements IWshShortcut.TargetPath
        Public Property Arguments As String = String.Empty Implements IWshShortcut.Arguments
        Public Property Description As String = String.Empty Implements IWshShortcut.Description
        Public Property IconLocation As String = String.Empty Implements IWshShortcut.IconLocation
        Public Property WindowStyle As Integer = 1 Implements IWshShortcut.WindowStyle

        Public Sub Save() Implements IWshShortcut.Save
            IO.File.WriteAllLines(_FullName, {
                "TargetPath=" & TargetPath, "Arguments=" & Arguments, "Description=" & Description,
                "IconLocation=" & IconLocation, "WindowStyle=" & WindowStyle})
        End Sub
    End Class

End Namespace
