Imports System.Windows.Forms
Imports EvdaTo

Public Class ConnectionDialogTests
    Implements IDisposable

    Private ReadOnly _ConfigFile As String = Utilities.AppPath & "config.ini"

    Public Sub New()
        File.Delete(_ConfigFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_ConfigFile)
    End Sub

    <Fact>
    Public Sub OkWritesConfigIniThatConnectionConfigReadsBack()
        AnswerNext(Of ConnectionDialog)(Sub(Dialog)
                                            Find(Of ComboBox)(Dialog, "ManagementComboBox").SelectedItem = "Vast"
                                            Find(Of ComboBox)(Dialog, "OdbcComboBox").Text = "BOT_VAST"
                                            Click(Dialog, "OkButton")
                                        End Sub)

        Assert.False(Dialogs.ShowConnectionDialog())

        Dim Config As New ConnectionConfig
        Assert.Equal(ShopManagement.ManagementType.Vast, Config.ShopManagementType)
        Assert.Equal("BOT_VAST", Config.DSN)
    End Sub

    <Fact>
    Public Sub CancelReturnsTrueAndWritesNothing()
        AnswerNext(Of ConnectionDialog)(Sub(Dialog) Click(Dialog, "CancelDialogButton"))

        Assert.True(Dialogs.ShowConnectionDialog())
        Assert.False(File.Exists(_ConfigFile))
    End Sub

    <Fact>
    Public Sub ReopenedDialogStartsFromTheSavedChoice()
        INIHelper.WriteConfig("ASA TireMaster", "tiremaster")
        Dim Shown As String = Nothing
        AnswerNext(Of ConnectionDialog)(Sub(Dialog)
                                            Shown = Find(Of ComboBox)(Dialog, "ManagementComboBox").SelectedItem & "|" & Find(Of ComboBox)(Dialog, "OdbcComboBox").Text
                                            Click(Dialog, "OkButton")
                                        End Sub)

        Assert.False(Dialogs.ShowConnectionDialog())
        Assert.Equal("ASA TireMaster|tiremaster", Shown)
    End Sub

    ''' <summary>
    ''' Vast on its stand-in DSN connects and, being multi-location, asks for the location next (a
    ''' failed connection would bring the connection dialog back instead).
    ''' </summary>
    <Fact>
    Public Sub CancelledLocationLeavesNoInstance()
        INIHelper.WriteConfig("Vast", "BOT_VAST")
        Dim LocationAsked As Boolean = False
        AnswerNext(Of Form)(Sub(Dialog)
                                LocationAsked = TypeOf Dialog Is LocationDialog
                                Click(Dialog, "CancelDialogButton")
                            End Sub)

        Assert.Null(ShopManagement.Instance)
        Assert.True(LocationAsked)
    End Sub
End Class
