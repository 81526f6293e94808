Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared steps: an encrypted policy beside the application, uninstall entries in the registry and
''' runs of App.exe as a user starts it (mono, under the current display).
''' </summary>
Module TestHelpers

    Public Const str_UninstallKey As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"

    Public Sub sub_WritePolicy(ByVal xml_Policy As XElement)
        Dim str_File As String = Path.Combine(str_AppFolder, "Policy.xml")
        xml_Policy.Save(str_File)
        sub_EncryptFile(str_File)
    End Sub

    Public Sub sub_AddUninstallEntry(ByVal str_Key As String, ByVal str_Name As String, ByVal str_Version As String, ByVal str_Uninstall As String)
        Using key_Entry As RegistryKey = Registry.CurrentUser.CreateSubKey(str_UninstallKey & "\" & str_Key)
            If str_Name IsNot Nothing Then key_Entry.SetValue("DISPLAYNAME", str_Name)
            If str_Version IsNot Nothing Then key_Entry.SetValue("DISPLAYVERSION", str_Version)
            If str_Uninstall IsNot Nothing Then key_Entry.SetValue("UNINSTALLSTRING", str_Uninstall)
        End Using
    End Sub

    Public Sub sub_RemoveUninstallEntries(ParamArray arr_Keys As String())
        For Each str_Key As String In arr_Keys
            Registry.CurrentUser.DeleteSubKeyTree(str_UninstallKey & "\" & str_Key, False)
        Next
    End Sub

    ''' <summary>
    ''' Starts App.exe from the test folder with mono and waits for it; returns its exit code and
    ''' console output.
    ''' </summary>
    Public Function func_RunApp(ByVal str_Arguments As String, ByRef str_Output As String) As Integer
        Dim psi As New ProcessStartInfo("mono", "App.exe " & str_Arguments)
        psi.WorkingDirectory = str_AppFolder
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using prc As Process = Process.Start(psi)
            Dim tsk_Error = prc.StandardError.ReadToEndAsync()
            str_Output = prc.StandardOutput.ReadToEnd()
            Assert.True(prc.WaitForExit(120000), "App.exe did not exit")
            str_Output &= tsk_Error.Result
            Return prc.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Runs a worker's SpinUp and waits for its Finished event, past a removal's 60-second timeout.
    ''' </summary>
    Public Sub sub_RunWorker(ByVal obj_Worker As Object)
        Using evt_Finished As New Threading.ManualResetEvent(False)
            Dim dlg_Handler As Action = Sub() evt_Finished.Set()
            Dim evi_Finished = obj_Worker.GetType().GetEvent("Finished")
            evi_Finished.AddEventHandler(obj_Worker, [Delegate].CreateDelegate(evi_Finished.EventHandlerType, dlg_Handler.Target, dlg_Handler.Method))
            obj_Worker.SpinUp()
            Assert.True(evt_Finished.WaitOne(120000), "Finished was not raised")
        End Using
    End Sub

End Module
