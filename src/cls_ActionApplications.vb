' Uninstalls a list of applications one at a time on a background thread, reporting each one's
' status through SQLLogging and debug messages. SpinUp starts the worker, which walks the
' ArrayList given to the constructor. For each struct_ActionApplication it splits the uninstall
' command into an executable and arguments, launches it, polls it once a second, and then confirms
' through cls_EnumerateApps that the application is gone before marking it Removed. A failure for
' one application is logged as Failed, and the loop moves on to the next one. When the list is
' done, ThreadComplete is set and Finished is raised on the worker thread, so handlers run on that
' thread.
Imports System.Threading
Imports System.IO

Public Class cls_ActionApplications

    Private _thread As Thread
    ''' <summary>
    ''' Holds the uninstaller for the application currently being processed; it is replaced for each
    ''' entry and disposed in the Finally block.
    ''' </summary>
    Private _process As Process

    Private _bln_ThreadComplete As New Boolean
    Private _bln_ThreadFailed As New Boolean
    Private _int_ProcessExitCode As New Integer
    ''' <summary>
    ''' Shared by the polling loop and the verification loop, so the timeout is counted from launch
    ''' and covers both waiting and verification.
    ''' </summary>
    Private _dtm_ProcessStartTime As New Date
    Private _arr_ActionApplications As New ArrayList

    'Public Properties
    Public ReadOnly Property ThreadFailed() As Boolean
        Get
            Return _bln_ThreadFailed
        End Get
    End Property

    Public ReadOnly Property ThreadComplete() As Boolean
        Get
            Return _bln_ThreadComplete
        End Get
    End Property

    Public ReadOnly Property ActionApplications() As ArrayList
        Get
            Return _arr_ActionApplications
        End Get
    End Property

    'Events
    Public Event CurrentApplicationChanged(ByVal str_AppName As String)
    Public Event Finished()

    'New Thread
    Public Sub New(ByVal actionapplications As ArrayList)
        ' The caller's list is kept by reference, so the worker iterates the same ArrayList object
        ' the caller passed in.
        _arr_ActionApplications = actionapplications
    End Sub

    Public Sub SpinUp()

        Try

            Dim tds As New ThreadStart(AddressOf _Start)
            _thread = New Thread(tds)
            ' A background thread does not keep the application alive when the main program exits.
            _thread.IsBackground = True
            _thread.Start()

            sub_DebugMessage(vbTab & "ActionApps: Thread spun up safely", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "ActionApps: ERROR: Unable to spin up Thread: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try

    End Sub

    Public Sub SpinDown()

        Try

            ' Only the reference is dropped; a worker that is still running continues until its
            ' loop ends.
            _thread = Nothing
            GC.Collect()

            sub_DebugMessage(vbTab & "ActionApps: Thread spun down safely", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "ActionApps: ERROR: Unable to spin down Thread: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try

    End Sub

    'Thread
    Private Sub _Start()

        sub_DebugMessage(vbTab & "ActionApps: Actioning Applications...", False, MsgBoxStyle.Information, False)

        Dim cls_EnumApps As New cls_EnumerateApps()

        ' For Each casts each item to struct_ActionApplication, so the list must hold only that
        ' type.
        For Each struct_App As struct_ActionApplication In _arr_ActionApplications

            ' In report-only mode nothing is launched, and CurrentApplicationChanged is not
            ' raised; each entry is only logged as "Report Only".
            If bln_ReportOnlyMode Then
                SQLLogging.SendApplicationStatus(struct_App.Name, "Report Only")
            Else

                Try

                    RaiseEvent CurrentApplicationChanged(struct_App.Name)

                    SQLLogging.SendApplicationStatus(struct_App.Name, "In Progress")

                    Dim str_UninstallFile As String = Nothing
                    Dim str_UninstallArguments As String = Nothing

                    If struct_App.WindowsInstaller = True Then
                        ' Windows Installer products are removed by product code: /X uninstalls,
                        ' /QN suppresses all UI, and REBOOT=ReallySuppress prevents an automatic
                        ' restart.
                        str_UninstallFile = Path.Combine(Environment.SystemDirectory, "MSIExec.Exe")
                        str_UninstallArguments = "/X " & struct_App.WindowsInstallerGUID & " /QN REBOOT=ReallySuppress"
                    Else
                        Dim str_CleanUninstallString As String = struct_App.UninstallString.Trim()

                        'If uninstall string is enclosed in quotes, remove them
                        If Left(struct_App.UninstallString, 1) = Chr(34) Then
                            str_CleanUninstallString = Replace(struct_App.UninstallString, Chr(34), "", 1, 2, CompareMethod.Text).Trim()
                        End If

                        'Is this rundll32?
                        If Left(str_CleanUninstallString.ToUpper(), 9) = "RUNDLL32 " Then
                            ' The system copy of RunDLL32.Exe is used, and everything after the
                            ' first space becomes its arguments. For example, RunDll32
                            ' setupapi.dll,Entry x passes "setupapi.dll,Entry x".
                            str_UninstallFile = Path.Combine(Environment.SystemDirectory, "RunDLL32.Exe")
                            str_UninstallArguments = str_CleanUninstallString.Substring(str_CleanUninstallString.IndexOf(" ")).Trim()

                        Else
                            If str_CleanUninstallString.IndexOf(" /") > 0 Then
                                str_UninstallFile = str_CleanUninstallString.Substring(0, str_CleanUninstallString.IndexOf(" /")).Trim()
                                str_UninstallArguments = str_CleanUninstallString.Substring(str_CleanUninstallString.IndexOf(" /")).Trim()
                            ElseIf str_CleanUninstallString.IndexOf(" -") > 0 Then
                                str_UninstallFile = str_CleanUninstallString.Substring(0, str_CleanUninstallString.IndexOf(" -")).Trim()
                                str_UninstallArguments = str_CleanUninstallString.Substring(str_CleanUninstallString.IndexOf(" -")).Trim()
                            Else
                                ' With no switch present, the command is cut just after the first
                                ' ".EXE", matched case-insensitively. For example,
                                ' C:\App\remove.exe x gives the file C:\App\remove.exe, and
                                ' Replace leaves x as the argument.
                                str_UninstallFile = str_CleanUninstallString.Substring(0, str_CleanUninstallString.ToUpper().IndexOf(".EXE") + 4).Trim()
                                If str_UninstallFile.Trim() <> str_CleanUninstallString.Trim() Then
                                    'Only needed if there are any arguments
                                    str_UninstallArguments = Replace(str_CleanUninstallString, str_UninstallFile, "").Trim()
                                End If

                            End If
                        End If
                    End If

                    'add quotes to uninstallfile if it has spaces
                    If str_UninstallFile.Contains(" ") = True AndAlso str_UninstallFile.First() <> """" Then
                        ' Wraps a path that contains spaces in quotes so it is kept as a single
                        ' file name; a path that already starts with a quote is left as it is.
                        str_UninstallFile = """" & str_UninstallFile & """"
                    End If

                    sub_DebugMessage(vbTab & "ActionApps: Action File: " & str_UninstallFile, False, MsgBoxStyle.Information, False)
                    sub_DebugMessage(vbTab & "ActionApps: Action Arguments: " & str_UninstallArguments, False, MsgBoxStyle.Information, False)

                    ' The quotes are stripped for the existence check only. A missing executable
                    ' throws before launch, so the entry is recorded as Failed.
                    If My.Computer.FileSystem.FileExists(str_UninstallFile.Replace(Chr(34), "")) = False Then
                        Throw New Exception("Installation files could not be found. To prevent this message from re-appearing, remove the application manually through the Control Panel")
                    End If

                    _process = New Process

                    Dim start As New ProcessStartInfo(str_UninstallFile, str_UninstallArguments)
                    start.WindowStyle = ProcessWindowStyle.Normal
                    ' Shell execution runs the uninstaller with its own normal window, so any
                    ' prompts it shows stay visible to the user.
                    start.UseShellExecute = True

                    _process.StartInfo = start

                    sub_DebugMessage(vbTab & "ActionApps: Starting Process...", False, MsgBoxStyle.Information, False)
                    _dtm_ProcessStartTime = Now()
                    _process.Start()

                    Dim dbl_TimeTaken As Double = System.Math.Round((Now() - _dtm_ProcessStartTime).TotalSeconds, 2)
                    Dim bln_AppSuccessfullyRemoved As Boolean = False

                    sub_DebugMessage(vbTab & "ActionApps: Waiting for Process to complete...", False, MsgBoxStyle.Information, False)
                    ' Polls once a second until removal is confirmed or Removal_Timeout seconds
                    ' have passed since launch; the resource string is parsed as an integer on
                    ' every check.
                    Do

                        Thread.Sleep(1000)
                        dbl_TimeTaken = System.Math.Round((Now() - _dtm_ProcessStartTime).TotalSeconds, 2)

                        If _process.HasExited Then

                            Select Case _process.ExitCode

                                ' Exit code 0 is success, and 3010 is the Windows Installer code
                                ' for success with a restart required.
                                Case 0, 3010
                                    'Success. (But check)
                                    sub_DebugMessage(vbTab & "ActionApps: Verifying application removal...", False, MsgBoxStyle.Information, False)

                                    'Wait for the program to actually uninstall
                                    Do
                                        'In the interest of time and the length of "remove" processes, 2 seconds will do.
                                        Thread.Sleep(2000)

                                        If cls_EnumApps.IsAppInstalled(struct_App.Name, struct_App.NamePartialMatch) = False Then
                                            bln_AppSuccessfullyRemoved = True
                                        Else
                                            sub_DebugMessage(vbTab & "ActionApps: Application still present. Retry in 2 seconds...", False, MsgBoxStyle.Information, False)
                                        End If

                                        dbl_TimeTaken = System.Math.Round((Now() - _dtm_ProcessStartTime).TotalSeconds, 2)
                                    Loop Until bln_AppSuccessfullyRemoved = True Or dbl_TimeTaken >= Integer.Parse(My.Resources.Removal_Timeout)

                                    ' Reached when the timeout expires while the application is
                                    ' still listed, so the entry is reported as Failed.
                                    If bln_AppSuccessfullyRemoved = False Then
                                        Throw New Exception("The application could not be removed due to user cancellation / uninstaller failure")
                                    End If

                                ' Any other exit code fails the entry at once, without
                                ' verification.
                                Case Else

                                    If struct_App.WindowsInstaller = True Then
                                        Throw New Exception("Windows Installer process failure. Exit Code: " & _process.ExitCode)
                                    Else
                                        Throw New Exception("Uninstall Process failure. Exit Code: " & _process.ExitCode)
                                    End If

                            End Select

                        End If

                    Loop Until bln_AppSuccessfullyRemoved = True Or dbl_TimeTaken >= Integer.Parse(My.Resources.Removal_Timeout)

                    ' Also reached when the uninstaller is still running when the timeout expires.
                    If bln_AppSuccessfullyRemoved = False Then
                        Throw New Exception("The application was not removed within a reasonable amount of time")
                    End If

                    sub_DebugMessage(vbTab & "ActionApps: Completed Successfully (took " & dbl_TimeTaken & " seconds)", False, MsgBoxStyle.Information, False)
                    SQLLogging.SendApplicationStatus(struct_App.Name, "Removed")

                Catch ex As Exception
                    ' Catching the exception per application lets the remaining entries still be
                    ' processed after one fails.
                    sub_DebugMessage(vbTab & "Unable to action application: " & struct_App.Name & ". " & ex.Message, True, MsgBoxStyle.Exclamation, False)
                    SQLLogging.SendApplicationStatus(struct_App.Name, "Failed")
                Finally
                    ' Releases the process handle. An uninstaller still running after the timeout
                    ' is left to run.
                    If _process IsNot Nothing Then _process.Dispose()
                End Try

            End If
        Next

        ' Set only after every entry has been handled, just before Finished is raised.
        _bln_ThreadComplete = True
        RaiseEvent Finished()

    End Sub

End Class
