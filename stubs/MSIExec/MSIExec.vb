' Stand-in for Windows Installer's MSIExec.Exe, for the call that src/cls_ActionApplications.vb
' makes: MSIExec.Exe /X <product code> /QN REBOOT=ReallySuppress. It removes that product's
' uninstall key from the hives that src/cls_EnumerateApps.vb reads and exits 0, or exits 1605
' (unknown product) when no hive holds it. Other switches are accepted and change nothing.
Module mdl_MSIExec

    Private ReadOnly arr_UninstallKeys As String() = {"Software\Microsoft\Windows\CurrentVersion\Uninstall",
                                                       "Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}

    Function Main(ByVal args As String()) As Integer
        Dim int_Remove As Integer = Array.FindIndex(args, Function(a) a.ToUpper() = "/X")
        If int_Remove < 0 OrElse int_Remove = args.Length - 1 Then
            Console.Error.WriteLine("Usage: MSIExec.Exe /X <product code> [/QN] [REBOOT=ReallySuppress]")
            Return 1639
        End If

        Dim str_Product As String = args(int_Remove + 1)
        Dim bln_Removed As Boolean = False
        For Each key_Hive As RegistryKey In {Registry.LocalMachine, Registry.CurrentUser}
            For Each str_Key As String In arr_UninstallKeys
                Using key_Uninstall As RegistryKey = key_Hive.OpenSubKey(str_Key, True)
                    If key_Uninstall IsNot Nothing AndAlso key_Uninstall.GetSubKeyNames().Contains(str_Product, StringComparer.OrdinalIgnoreCase) Then
                        key_Uninstall.DeleteSubKeyTree(str_Product)
                        bln_Removed = True
                    End If
                End Using
            Next
        Next

        If Not bln_Removed Then
            Console.Error.WriteLine("This action is only valid for products that are currently installed: " & str_Product)
            Return 1605
        End If
        Return 0
    End Function

End Module
