Imports Microsoft.Win32

''' <summary>
''' Each test gets a fresh machine name and SQL logging pointed at the shared fixture's server, so
''' the statuses it reads back are only its own.
''' </summary>
Public Class RemovalTests
    Inherits SQLTestBase

    Public Sub New(ByVal fix_Server As SQLServerFixture)
        MyBase.New(fix_Server)
        ' SQLTestBase.Dispose sets this back to True after each test; False makes breaches get
        ' actioned instead of only reported.
        bln_ReportOnlyMode = False
        ' Under Mono Environment.SystemDirectory is "", so MSIExec.Exe is found in the current folder.
        Environment.CurrentDirectory = str_AppFolder
    End Sub

    ''' <summary>
    ''' An executable uninstaller script in the test folder that runs str_Body.
    ''' </summary>
    Private Function func_Script(ByVal str_Name As String, ByVal str_Body As String) As String
        Dim str_File As String = Path.Combine(str_AppFolder, str_Name & ".sh")
        File.WriteAllText(str_File, "#!/bin/sh" & vbLf & str_Body & vbLf)
        ' WaitForExit makes sure the script is executable before any caller runs it.
        Process.Start("chmod", "+x " & str_File).WaitForExit()
        Return str_File
    End Function

    ''' <summary>
    ''' A script that removes the uninstall entry str_Key through the registry API, as an uninstaller does.
    ''' </summary>
    Private Function func_RemovingScript(ByVal str_Key As String) As String
        ' The verbatim @"" string keeps the key path's backslashes literal for the csharp
        ' one-liner, which deletes the script's own uninstall key.
        Return func_Script(str_Key, "csharp -e 'Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(@""" & str_UninstallKey & "\" & str_Key & """);'")
    End Function

    Private Function func_Registered() As String()
        ' Key names are returned as stored, so callers compare them with
        ' StringComparer.OrdinalIgnoreCase.
        Using key_Uninstall As RegistryKey = Registry.CurrentUser.OpenSubKey(str_UninstallKey)
            Return key_Uninstall.GetSubKeyNames()
        End Using
    End Function

    ''' <summary>
    ''' Reports the breaches and actions them as frm_Main does; returns the names that
    ''' CurrentApplicationChanged gave, and the statuses in AppName order.
    ''' </summary>
    Private Function func_ReportAndAction(ByVal arr_Apps As struct_ActionApplication(), ByRef arr_Statuses As String()) As List(Of String)
        Dim arr_Changed As New List(Of String)
        ' The report creates this run's rows first, so the statuses read afterwards come from rows
        ' this report made and the action updated.
        SQLLogging.SendApplicationReport(New ArrayList(arr_Apps))
        Dim obj_Action As New cls_ActionApplications(New ArrayList(arr_Apps))
        ' The handler records names in the order they are raised, which
        ' MissingFailingOrHangingUninstallerFails... checks against the input order.
        AddHandler obj_Action.CurrentApplicationChanged, Sub(str_Name) arr_Changed.Add(str_Name)

        sub_RunWorker(obj_Action)

        ' ThreadComplete is asserted because sub_RunWorker only proves that Finished was raised.
        Assert.True(obj_Action.ThreadComplete)
        ' Index 4 is AppStatus in func_Reported's column list, and the rows come ordered by
        ' AppName.
        arr_Statuses = func_Reported().Select(Function(r) CStr(r(4))).ToArray()
        Return arr_Changed
    End Function

    <Fact>
    Public Sub WindowsInstallerEntryIsRemovedThroughMSIExec()
        sub_AddUninstallEntry("{TEST-MSI-1}", "Test Installer Tool", "1.0", "MsiExec.exe /X{TEST-MSI-1}")
        Dim arr_Statuses As String() = Nothing
        Try
            ' The second entry has a GUID but no registry entry, so MSIExec is expected to fail on
            ' it.
            func_ReportAndAction({func_Action("Test Installer Tool", "1.0", "{TEST-MSI-1}", Nothing),
                         func_Action("Test Unregistered Tool", "1.0", "{TEST-MSI-2}", Nothing)}, arr_Statuses)

            Assert.Equal({"Removed", "Failed"}, arr_Statuses)
            Assert.DoesNotContain("{test-msi-1}", func_Registered(), StringComparer.OrdinalIgnoreCase)
        Finally
            sub_RemoveUninstallEntries("{TEST-MSI-1}")
        End Try
    End Sub

    <Fact>
    Public Sub MissingFailingOrHangingUninstallerFailsWithoutStoppingAScriptThatRemovesItsEntry()
        sub_AddUninstallEntry("TestAfterTool", "Test D After Tool", "1.0", "unused")
        ' The hanging script writes its PID here, and exec makes that PID the sleep itself, so
        ' Finally can kill it after the timeout.
        Dim str_HangingPid As String = Path.Combine(str_AppFolder, "hanging.pid")
        File.Delete(str_HangingPid)
        Dim arr_Statuses As String() = Nothing
        Try
            ' A has no uninstaller file, B exits 3, C outlasts the removal timeout, and D deletes
            ' its own key. All four must be attempted in order, and D must still end as Removed.
            Dim arr_Changed = func_ReportAndAction({func_Action("Test A Missing Tool", "1.0", Nothing, Path.Combine(str_AppFolder, "no-such-uninstaller.sh") & " /S"),
                                           func_Action("Test B Failing Tool", "1.0", Nothing, func_Script("failing", "exit 3") & " /S"),
                                           func_Action("Test C Hanging Tool", "1.0", Nothing, func_Script("hanging", "echo $$ > " & str_HangingPid & "; exec sleep 600") & " /S"),
                                           func_Action("Test D After Tool", "1.0", Nothing, func_RemovingScript("TestAfterTool") & " /S")}, arr_Statuses)

            Assert.Equal({"Test A Missing Tool", "Test B Failing Tool", "Test C Hanging Tool", "Test D After Tool"}, arr_Changed)
            Assert.Equal({"Failed", "Failed", "Failed", "Removed"}, arr_Statuses)
            Assert.DoesNotContain("testaftertool", func_Registered(), StringComparer.OrdinalIgnoreCase)
        Finally
            sub_RemoveUninstallEntries("TestAfterTool")
            ' The file exists only if the hanging script ran, so the kill is skipped when it never
            ' started.
            If File.Exists(str_HangingPid) Then Process.GetProcessById(CInt(File.ReadAllText(str_HangingPid))).Kill()
        End Try
    End Sub

    <Fact>
    Public Sub RemovalModeRunRemovesAScriptAndAnInstallerBreach()
        ' The policy entry "Test Run" is partial with version 2.0, so both entries at 1.0 match
        ' it: one is removed by its script and the other through MSIExec.
        sub_AddUninstallEntry("TestRunScriptTool", "Test Run Script Tool", "1.0", func_RemovingScript("TestRunScriptTool") & " /S")
        sub_AddUninstallEntry("{TEST-MSI-3}", "Test Run Installer Tool", "1.0", "MsiExec.exe /X{TEST-MSI-3}")
        sub_WritePolicy(<Policy>
                            <SQLLogging SQLServer=<%= str_SQLServer %> SQLDatabase="Compliance" SQLTrustedAuth="False" SQLUsername="tool" SQLPassword="secret"/>
                            <Application Name="Test Run" NamePartialMatch="True" PolicyVersion="2.0" PolicyReason="Outdated"/>
                        </Policy>)
        Dim str_Output As String = Nothing
        Try
            ' Cleanup runs even if App.exe fails, because its keys would otherwise stay in the
            ' real registry.
            Assert.Equal(0, func_RunApp("/REMOVALMODE", str_Output))
        Finally
            sub_RemoveUninstallEntries("TestRunScriptTool", "{TEST-MSI-3}")
        End Try

        Assert.Contains("Match: Removal Mode", str_Output)
        Assert.DoesNotContain("testrunscripttool", func_Registered(), StringComparer.OrdinalIgnoreCase)
        Assert.DoesNotContain("{test-msi-3}", func_Registered(), StringComparer.OrdinalIgnoreCase)
        ' App.exe reports under the real machine name, which str_Machine holds, so the global is
        ' restored before querying its rows.
        str_EnvComputerName = str_Machine
        Assert.Equal({"Removed", "Removed"}, func_Reported().Select(Function(r) CStr(r(4))))
    End Sub

End Class
