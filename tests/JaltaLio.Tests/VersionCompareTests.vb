Imports JaltaLio

Public Class VersionCompareTests

    Private Shared Function NewAppFolder(updateXml As String, versionXml As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "jaltalio-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        If updateXml IsNot Nothing Then File.WriteAllText(folder & "update.xml", updateXml)
        If versionXml IsNot Nothing Then File.WriteAllText(folder & "version.xml", versionXml)
        Return folder
    End Function

    <Fact>
    Public Sub NewerServerNumberMeansUpdate()
        modMenu.AppPath = NewAppFolder("<update><messaging>7</messaging></update>", "<version><messaging>6</messaging></version>")
        Assert.True(modMenu.IsUpdateAvailable("Messaging"))
    End Sub

    <Fact>
    Public Sub SameNumberMeansNoUpdate()
        modMenu.AppPath = NewAppFolder("<update><messaging>6</messaging></update>", "<version><messaging>6</messaging></version>")
        Assert.False(modMenu.IsUpdateAvailable("messaging"))
    End Sub

    <Theory>
    <InlineData("<update><messaging>7</messaging></update>", Nothing)>
    <InlineData("<update><messaging>seven</messaging></update>", "<version><messaging>6</messaging></version>")>
    Public Sub MissingFileOrBadNumberMeansNoUpdate(updateXml As String, versionXml As String)
        modMenu.AppPath = NewAppFolder(updateXml, versionXml)
        Assert.False(modMenu.IsUpdateAvailable("messaging"))
    End Sub

End Class
