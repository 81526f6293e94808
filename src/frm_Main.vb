' Runs a staged pipeline on the form. It reads the policy and caches domain groups, enumerates
' installed applications, compares them with the policy, then lists the deviations and hands them
' to a worker that actions them before the program shuts down. Each stage creates a worker object,
' calls SpinUp, and handles its Finished event by calling SpinDown, copying the results into a
' form-level ArrayList and raising a private "complete check" event. The check handler goes on
' only once the worker reports ThreadComplete, marshals itself onto the UI thread with Invoke, and
' then starts the next stage. The first stage waits on two workers, so it advances only when both
' have set ThreadComplete.
Option Explicit On
Imports System.Threading
Imports System.Windows
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Management
Imports System.Windows.Forms
Imports mdl_Structures
Imports System.IO
Imports System.DirectoryServices

Public Class frm_Main

    ''' <summary>
    ''' These lists carry results from one stage to the next; sub_ReadPolicy clears them at the
    ''' start of each run.
    ''' </summary>
    Dim arr_InstalledApplications As New ArrayList
    Dim arr_PolicyApplications As New ArrayList
    Dim arr_ActionApplications As New ArrayList
    Dim arr_PolicyFiles As New ArrayList
    Dim arr_ActionFiles As New ArrayList

    ''' <summary>
    ''' Because these fields are WithEvents, the Handles clauses below follow whichever instance is
    ''' currently assigned, so assigning a new worker rewires its Finished handler automatically.
    ''' </summary>
    Private WithEvents ReadPolicy As cls_ReadPolicy
    Private WithEvents CacheDomainGroups As cls_CacheDomainGroups
    Private WithEvents EnumerateApps As cls_EnumerateApps
    Private WithEvents CompareApps As cls_CompareApps
    Private WithEvents ActionApps As cls_ActionApplications

    ''' <summary>
    ''' Each Finished handler raises one of these private events, so that each stage's "is it done,
    ''' then move on" logic sits in one handler that can re-invoke itself on the UI thread.
    ''' </summary>
    Private Delegate Sub ReadPolicyCompleteCheckEventHandler()
    Private Event ReadPolicyCompleteCheck As ReadPolicyCompleteCheckEventHandler
    Private Delegate Sub EnumerateAppsCompleteCheckEventHandler()
    Private Event EnumerateAppsCompleteCheck As EnumerateAppsCompleteCheckEventHandler
    Private Delegate Sub PolicyComparisonCompleteCheckEventHandler()
    Private Event PolicyComparisonCompleteCheck As PolicyComparisonCompleteCheckEventHandler

    Private Delegate Sub ActionItemsCompleteCheckEventHandler()
    Private Event ActionItemsCompleteCheck As ActionItemsCompleteCheckEventHandler

    Dim SQLLoggingFailure As Boolean = False

    Dim aUnInstall(100, 6)
    Dim applicationPath As String = My.Application.Info.DirectoryPath
    Dim logFileObject As TextWriter
    Dim appRemovalTimeout As Integer = 60
    Dim manualStatus As String = "Removing application. If it cannot be automatically removed, you will be prompted to manually remove this application"

    Dim computerName As String = My.Computer.Name
    Dim status As String = Nothing
    Dim appComplete As Boolean = False
    Dim startTime As DateTime = Nothing
    Dim uninstallRequired As Boolean = False
    Dim iUninstallCount As Integer = 0
    Dim FailedToRemove As String = ""
    Dim dSQLCurrentTime

    Dim skipUninstall As Boolean = False

    Dim uninstallString As String = Nothing
    Dim uninstallArguments As String = Nothing


    ''' <summary>
    ''' Command-line flags are parsed here in Load, before Shown starts the pipeline, so report-only
    ''' and silent mode are settled before sub_ActionItems reads them.
    ''' </summary>
    Private Sub frm_Main_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        mdl_Globals.sub_AppInitialise()
        Me.Hide()
        mdl_Globals.DisableCloseButton(Me.Handle)
        sub_InitParseCommandLine()

    End Sub

    ''' <summary>
    ''' Shown fires after Load, once the window handle exists, which the later Invoke calls on this
    ''' form rely on.
    ''' </summary>
    Private Sub frm_Main_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown
        sub_ReadPolicy()
    End Sub

    Private Sub frm_Main_Resize(sender As System.Object, e As System.EventArgs) Handles MyBase.Resize

        ' only because I have trouble working out how to minimise on launch
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
            Exit Sub
        End If

        ' The Item column takes whatever width the other four columns leave, less 4 pixels; e.g. a
        ' 800-pixel list with four 100-pixel columns gives 800 - 4 - 400 = 396.
        clm_Item.Width = listView.Width - 4 - clm_ItemDeviation.Width - clm_ItemPolicy.Width - clm_ItemReason.Width - clm_ItemAction.Width
    End Sub

    Private Sub frm_Main_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Closing is always cancelled and the form only hidden; in this form the process ends
        ' through the sub_AppShutdown calls instead.
        e.Cancel = True
        Me.Hide()

    End Sub

#Region "Read Policy"

    ''' <summary>
    ''' Resets the list view and all result lists, then starts the policy reader and the
    ''' domain-group cache in parallel; both completions funnel into sub_ReadPolicyCompleteCheck.
    ''' </summary>
    Private Sub sub_ReadPolicy()

        Dim lvi As ListViewItem

        sub_UpdateStatus("Initialising...")
        mdl_Globals.sub_DebugMessage("Initialising...", False, MsgBoxStyle.Information, False)

        Me.toolStripProgressBar.Visible = True

        For Each lvi In listView.Items
            lvi.Remove()
        Next

        arr_PolicyApplications.Clear()
        arr_PolicyFiles.Clear()

        arr_InstalledApplications.Clear()

        arr_ActionApplications.Clear()
        arr_ActionFiles.Clear()

        ' New worker instances are created on every run, so no state from an earlier run is
        ' reused.
        ReadPolicy = New cls_ReadPolicy
        CacheDomainGroups = New cls_CacheDomainGroups

        ReadPolicy.SpinUp()
        CacheDomainGroups.SpinUp()
    End Sub

    ''' <summary>
    ''' Finally raises the check even when SpinDown or the copy throws, so an error is reported but
    ''' the completion check still runs.
    ''' </summary>
    Private Sub sub_ReadPolicyFinished() Handles ReadPolicy.Finished

        Dim myStruct_PolicyApplication As struct_PolicyApplication

        Try

            ReadPolicy.SpinDown()

            For Each myStruct_PolicyApplication In ReadPolicy.Applications
                arr_PolicyApplications.Add(myStruct_PolicyApplication)
            Next

        Catch ex As Exception

            mdl_Globals.sub_DebugMessage(ex.Message, True, MsgBoxStyle.Exclamation, True)

        Finally

            RaiseEvent ReadPolicyCompleteCheck()

        End Try

    End Sub

    Private Sub sub_CacheDomainGroupsFinished() Handles CacheDomainGroups.Finished

        Try

            CacheDomainGroups.SpinDown()

        Catch ex As Exception

            mdl_Globals.sub_DebugMessage(ex.Message, True, MsgBoxStyle.Exclamation, True)

        Finally

            RaiseEvent ReadPolicyCompleteCheck()

        End Try
    End Sub

    ''' <summary>
    ''' Both finished handlers call this, and whichever worker finishes second sees both flags set.
    ''' When called off the UI thread it re-invokes itself there and returns, and the flag test is
    ''' repeated on that second pass.
    ''' </summary>
    Private Sub sub_ReadPolicyCompleteCheck() Handles MyClass.ReadPolicyCompleteCheck

        If ReadPolicy.ThreadComplete And CacheDomainGroups.ThreadComplete Then

            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf sub_ReadPolicyCompleteCheck))
                Exit Sub
            End If

            ' The initial report is sent only after both the policy and the group cache are in
            ' place.
            mdl_Globals.SQLLogging.SendInitialReport()
            mdl_Globals.sub_DebugMessage("Initialisation Complete", False, MsgBoxStyle.Information, False)

            sub_EnumerateApps()

        End If

    End Sub

#End Region

#Region "Enumerate Applications"

    ''' <summary>
    ''' Starts the enumeration worker; its results land in arr_InstalledApplications.
    ''' </summary>
    Private Sub sub_EnumerateApps()

        sub_UpdateStatus("Enumerating Installed Applications...")
        mdl_Globals.sub_DebugMessage("Enumerating Installed Applications...", False, MsgBoxStyle.Information, False)

        EnumerateApps = New cls_EnumerateApps
        EnumerateApps.SpinUp()

    End Sub

    Private Sub sub_EnumerateAppsFinished() Handles EnumerateApps.Finished

        Dim myStruct_InstalledApplication As struct_InstalledApplication

        Try

            EnumerateApps.SpinDown()

            For Each myStruct_InstalledApplication In EnumerateApps.Applications
                arr_InstalledApplications.Add(myStruct_InstalledApplication)
            Next

        Catch ex As Exception

            mdl_Globals.sub_DebugMessage(ex.Message, True, MsgBoxStyle.Exclamation, True)

        Finally

            RaiseEvent EnumerateAppsCompleteCheck()

        End Try

    End Sub


    ''' <summary>
    ''' Same pattern as the policy check, but gated on a single worker.
    ''' </summary>
    Private Sub sub_EnumerateAppsCompleteCheck() Handles MyClass.EnumerateAppsCompleteCheck

        If EnumerateApps.ThreadComplete Then

            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf sub_EnumerateAppsCompleteCheck))
                Exit Sub
            End If

            mdl_Globals.sub_DebugMessage("Enumeration Complete", False, MsgBoxStyle.Information, False)

            sub_PolicyComparison()

        End If

    End Sub

#End Region

#Region "Policy Comparison"

    Private Sub sub_PolicyComparison()
        sub_UpdateStatus("Performing Policy Comparison...")
        mdl_Globals.sub_DebugMessage("Performing Policy Comparison...", False, MsgBoxStyle.Information, False)
        ' Both lists are complete here because this stage starts only from the enumeration check.
        CompareApps = New cls_CompareApps(arr_InstalledApplications, arr_PolicyApplications)
        CompareApps.SpinUp()
    End Sub

    Private Sub sub_CompareAppsFinished() Handles CompareApps.Finished

        Dim myStruct_ActionApplication As struct_ActionApplication

        Try

            CompareApps.SpinDown()

            For Each myStruct_ActionApplication In CompareApps.ActionApplications
                arr_ActionApplications.Add(myStruct_ActionApplication)
            Next

        Catch ex As Exception

            mdl_Globals.sub_DebugMessage(ex.Message, True, MsgBoxStyle.Exclamation, True)

        Finally

            RaiseEvent PolicyComparisonCompleteCheck()

        End Try

    End Sub

    Private Sub sub_CompareCompleteCheck() Handles MyClass.PolicyComparisonCompleteCheck

        If CompareApps.ThreadComplete Then

            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf sub_CompareCompleteCheck))
                Exit Sub
            End If

            ' The results are already copied into arr_ActionApplications, so the worker reference
            ' can be dropped.
            CompareApps = Nothing

            ' An application report is sent only when at least one deviation was found.
            If arr_ActionApplications.Count > 0 Then
                mdl_Globals.SQLLogging.SendApplicationReport(arr_ActionApplications)
            End If

            mdl_Globals.sub_DebugMessage("Policy Comparison Complete", False, MsgBoxStyle.Information, False)

            sub_ActionItems()

        End If

    End Sub

#End Region

#Region "Perform Action"

    ''' <summary>
    ''' Builds one list row per deviation, shows the form unless silent, and starts the action
    ''' worker. With no deviations it shuts down with code 0 and the worker is never started.
    ''' </summary>
    Private Sub sub_ActionItems()

        Dim myStruct_ActionApplication As struct_ActionApplication
        Dim lvi As ListViewItem

        ActionApps = New cls_ActionApplications(arr_ActionApplications)

        If arr_ActionApplications.Count = 0 Then
            mdl_Globals.sub_DebugMessage("Nothing to Action!", False, MsgBoxStyle.Information, False)
            mdl_Globals.sub_AppShutdown(0)
            Exit Sub
        End If

        For Each myStruct_ActionApplication In arr_ActionApplications

            ' Sub-items fill the columns in order: installed version, policy version, reason, then
            ' the action text.
            lvi = New ListViewItem(myStruct_ActionApplication.Name)

            ' A missing version is shown as "N/A" rather than left blank.
            If myStruct_ActionApplication.Version = Nothing Then
                lvi.SubItems.Add("N/A")
            Else
                lvi.SubItems.Add(myStruct_ActionApplication.Version)
            End If

            If myStruct_ActionApplication.PolicyVersion = Nothing Then
                lvi.SubItems.Add("N/A")
            Else
                lvi.SubItems.Add(myStruct_ActionApplication.PolicyVersion)
            End If

            lvi.SubItems.Add(myStruct_ActionApplication.PolicyReason)

            ' The Action column only reflects the mode flag set from the command line; the actual
            ' work is done by the action worker.
            If mdl_Globals.bln_ReportOnlyMode Then
                lvi.SubItems.Add("Report Only")
            Else
                lvi.SubItems.Add("Remove")
            End If

            listView.Items.Add(lvi)

        Next

        sub_UpdateStatus("Actioning Items...")
        mdl_Globals.sub_DebugMessage("Actioning Items...", False, MsgBoxStyle.Information, False)

        ' forcing the form to the foreground
        If Not mdl_Globals.bln_SilentMode Then
            Me.Show()
            Me.WindowState = FormWindowState.Normal
            ' Setting TopMost on and straight off pulls the window above others without leaving it
            ' pinned on top.
            Me.TopMost = True
            Me.TopMost = False
            Me.BringToFront()
            ' DoEvents lets the list and status paint before the worker starts.
            Application.DoEvents()
        End If

        ActionApps.SpinUp()

    End Sub

    ''' <summary>
    ''' The status shows which application is current; DoEvents forces the label to repaint at once.
    ''' </summary>
    Private Sub sub_ActionApplicationsCurrentChanged(str_AppName As String) Handles ActionApps.CurrentApplicationChanged

        sub_UpdateStatus("Removing " + str_AppName + "...")
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Finally ensures the final check runs even if SpinDown throws.
    ''' </summary>
    Private Sub sub_ActionAppsFinished() Handles ActionApps.Finished
        Try

            ActionApps.SpinDown()

        Catch ex As Exception

            mdl_Globals.sub_DebugMessage(ex.Message, True, MsgBoxStyle.Exclamation, True)

        Finally

            RaiseEvent ActionItemsCompleteCheck()

        End Try
    End Sub

    Private Sub sub_ActionItemsCompleteCheck() Handles MyClass.ActionItemsCompleteCheck

        If ActionApps.ThreadComplete Then

            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf sub_ActionItemsCompleteCheck))
                Exit Sub
            End If

            mdl_Globals.sub_DebugMessage("All Actions Complete", False, MsgBoxStyle.Information, False)
            sub_UpdateStatus("All Actions Complete")

            Me.toolStripProgressBar.Visible = False

            ' DoEvents paints the final status and hides the progress bar before the 3-second
            ' blocking sleep, so the message stays visible until shutdown with code 0.
            Application.DoEvents()
            System.Threading.Thread.Sleep(3000)
            mdl_Globals.sub_AppShutdown(0)

        End If

    End Sub

#End Region

#Region "Command Line Params"

    ''' <summary>
    ''' Arguments are matched case-insensitively with Contains, so a switch is recognised anywhere
    ''' inside an argument. When no arguments are given, the mode flags keep whatever values
    ''' mdl_Globals set.
    ''' </summary>
    Private Sub sub_InitParseCommandLine()

        mdl_Globals.sub_DebugMessage("* Parse Command Line *", False, MsgBoxStyle.Information, False)

        Dim clArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim intCount As Integer
        Dim strCheck As String
        Dim strValue As String

        Try
            clArgs = My.Application.CommandLineArgs
            If clArgs.Count <= 0 Then
                ' no parameters passed
                mdl_Globals.sub_DebugMessage("No command-line parameters specified", False, MsgBoxStyle.Information, False)
                Exit Sub
            End If
            For intCount = 0 To clArgs.Count - 1

                mdl_Globals.sub_DebugMessage("Checking: " + clArgs(intCount).ToUpper, False, MsgBoxStyle.Information, False)

                strCheck = "/E:"
                If clArgs(intCount).ToUpper.Contains(strCheck) = True Then
                    ' found a match
                    mdl_Globals.sub_DebugMessage("Match: Add Compliance File for Encrypting", False, MsgBoxStyle.Information, False)
                    ' The prefix is stripped by length from the original argument, keeping its
                    ' case; e.g. "/e:C:\Pol.xml" yields "C:\Pol.xml". This assumes the switch is
                    ' at the start of the argument.
                    strValue = clArgs(intCount).Remove(0, strCheck.Length)
                    mdl_Globals.sub_DebugMessage("Encrypting File: " + strValue, False, MsgBoxStyle.Information, False)
                    mdl_Globals.sub_EncryptFile(strValue)
                    ' The encrypt switch is a one-shot mode: after encrypting, the program shuts
                    ' down with code 0 instead of running the pipeline.
                    mdl_Globals.sub_AppShutdown(0)
                End If


                strCheck = "/REMOVALMODE"
                If clArgs(intCount).ToUpper.Contains(strCheck) = True Then
                    ' found a match
                    mdl_Globals.sub_DebugMessage("Match: Removal Mode", False, MsgBoxStyle.Information, False)
                    ' Removal mode turns off both report-only and silent mode, so the form is
                    ' shown and rows read "Remove".
                    mdl_Globals.bln_ReportOnlyMode = False
                    mdl_Globals.bln_SilentMode = False
                End If

                strCheck = "/DEBUGMODE"
                If clArgs(intCount).ToUpper.Contains(strCheck) = True Then
                    ' found a match
                    mdl_Globals.sub_DebugMessage("Match: Debug Mode", False, MsgBoxStyle.Information, False)
                    ' Debug mode only turns off silent mode; the report-only setting is left as it
                    ' was.
                    mdl_Globals.bln_SilentMode = False
                End If

            Next intCount

        Catch ex As Exception
            mdl_Globals.sub_DebugMessage(ex.Message, True, MsgBoxStyle.Exclamation, True)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Calling this with no argument passes Nothing, which clears the status label.
    ''' </summary>
    Public Sub sub_UpdateStatus(Optional str_DebugMessage As String = Nothing)

        Me.toolStripStatusLabel.Text = str_DebugMessage

    End Sub

End Class
