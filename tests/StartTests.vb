''' <summary>
''' Checks that sub_AppInitialise, with logging on and the log paths pointed at a fresh folder,
''' creates the log file and writes the start banner and machine details, and that later debug
''' messages are appended. Finally closes and clears obj_LogFile and turns logging off, so the file
''' can be read and later tests write nothing to it.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartWithLoggingOnOpensTheDailyLogAndWritesTheDebugInfo()
        Dim str_Folder As String = Path.Combine(str_AppFolder, "TestLogs")
        If Directory.Exists(str_Folder) Then Directory.Delete(str_Folder, True)
        bln_SettingsLoggingEnabled = True
        str_LogFolder = str_Folder
        str_LogFile = Path.Combine(str_Folder, "Test.Log")
        Try
            sub_AppInitialise()
            sub_DebugMessage("After start")
        Finally
            obj_LogFile.Close()
            obj_LogFile = Nothing
            bln_SettingsLoggingEnabled = False
        End Try

        Dim str_Log As String = File.ReadAllText(str_LogFile)
        Assert.Contains("Software Compliance Tool ", str_Log)
        Assert.Contains(" - IT Services", str_Log)
        Assert.Contains("Machine Name: " & str_EnvComputerName, str_Log)
        Assert.Contains("OS Architecture: AMD64", str_Log)
        Assert.EndsWith("After start" & Environment.NewLine, str_Log)
        Assert.DoesNotContain("Running in Debug Mode", str_Log)
    End Sub

End Class
