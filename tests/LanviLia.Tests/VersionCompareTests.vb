Imports LanviLia
Imports LanviLia.My.MyProject

Public Class VersionCompareTests

    Private Shared Sub UseAppFolder(updateXml As String, versionXml As String)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "lanvilia-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        File.WriteAllText(folder & "update.xml", updateXml)
        File.WriteAllText(folder & "version.xml", versionXml)
        modMenu.AppPath = folder
    End Sub

    <Fact>
    Public Sub NewerServerNumberMeansUpdateAndIsOffered()
        UseAppFolder("<update><callerid>10</callerid></update>", "<version><callerid>9</callerid></version>")
        Assert.True(modMenu.IsUpdateAvailable("CallerID"))
        Assert.Equal("10", Forms.frmUpdate.NewVersion)
    End Sub

    <Fact>
    Public Sub OlderServerNumberMeansNoUpdate()
        UseAppFolder("<update><callerid>3</callerid></update>", "<version><callerid>4</callerid></version>")
        Assert.False(modMenu.IsUpdateAvailable("callerid"))
    End Sub

End Class
