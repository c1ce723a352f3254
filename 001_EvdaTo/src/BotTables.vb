''' <summary>
''' The add-on table check of the backends that write their tables' columns in their own dialect.
''' </summary>
Friend Module BotTables

    ''' <summary>
    ''' Creates each table (name and column list) that Existing lacks, seeding the text templates
    ''' and version 1 with their tables, then applies the version steps: at version 1 the
    ''' MediaUrl column (AddMediaUrl is the dialect's ADD clause for it).
    ''' </summary>
    Friend Sub CreateMissing(Backend As ShopManagement, Existing As List(Of String), Tables As Dictionary(Of String, String), AddMediaUrl As String)
        For Each Table As KeyValuePair(Of String, String) In Tables
            If Not Existing.Contains(Table.Key, StringComparer.OrdinalIgnoreCase) Then
                Backend.DatabaseConnection.Execute("CREATE TABLE " & Table.Key & " (" & Table.Value & ")")
                If Table.Key = "BOT_Text_Template" Then Backend.CreateTextMessageTemplateDefaults()
                If Table.Key = "BOT_DbVersion" Then Backend.DatabaseConnection.Execute("INSERT INTO BOT_DbVersion (VersionNumber) VALUES (1)")
            End If
        Next

        Dim CurrentDbVersion As Integer = Backend.GetBotDbVersion()
        If CurrentDbVersion = 1 Then
            Backend.DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction " & AddMediaUrl)
            Backend.UpdateBotDbVersion(CurrentDbVersion + 1)
        End If
    End Sub

End Module
