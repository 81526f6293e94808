Imports System.Threading
Imports System.Text.RegularExpressions

''' <summary>
''' Compares installed applications with policy entries on a background thread and collects matches
''' that are older than policy, or banned, into ActionApplications.
''' </summary>
Public Class cls_CompareApps

    ' Create Required Threading Objects
    Private _thread As Thread

    ' Create Private Declarations
    Private _bln_ThreadComplete As Boolean = False
    Private _bln_ThreadFailed As Boolean = False
    Private _arr_ActionApplications As New ArrayList
    Private _arr_InstalledApplications As New ArrayList
    Private _arr_PolicyApplications As New ArrayList

    ' Create Class Properties
    Public ReadOnly Property ThreadFailed As Boolean
        Get
            Return _bln_ThreadFailed
        End Get
    End Property
    Public ReadOnly Property ThreadComplete As Boolean
        Get
            Return _bln_ThreadComplete
        End Get
    End Property
    ''' <summary>
    ''' This is the live list the worker thread fills. Read it only after Finished or
    ''' ThreadComplete, since ArrayList is not synchronized.
    ''' </summary>
    Public ReadOnly Property ActionApplications As ArrayList
        Get
            Return _arr_ActionApplications
        End Get
    End Property

    ' Create Class Events
    Public Event Finished()

    ' Constructor
    Public Sub New(ByVal installedapplications As ArrayList,
                   ByVal policyapplications As ArrayList)

        ' Set Object Properties
        _arr_InstalledApplications = installedapplications
        ' The lists are stored by reference, not copied. Changing either one while the thread runs
        ' makes its For Each throw.
        _arr_PolicyApplications = policyapplications

    End Sub

    ' Spin Up Method (starts the thread)
    Public Sub SpinUp()
        ' This function just spins up the thread in the background and exits. It's designed to run many instances concurrently.

        Try

            ' A new run starts with no failure and an empty action list.
            _bln_ThreadFailed = False
            _arr_ActionApplications.Clear()

            ' Create new thread
            Dim t = New ThreadStart(AddressOf _Start)
            ' If creating or starting the thread throws, _Start never runs: Finished is not raised
            ' and ThreadComplete stays False, and only the debug log shows the failure.
            _thread = New Thread(t)
            ' A background thread does not keep the process alive once the forms close.
            _thread.IsBackground = True
            _thread.Start()

            ' Send a message to the Debug Log
            sub_DebugMessage("	CompareApps: Thread spun up safely",
                             False, MsgBoxStyle.Information, False)

        Catch ex As Exception

            ' Send a message to the Debug Log
            sub_DebugMessage("	CompareApps: ERROR: Unable to spin up Thread: " & ex.Message,
                             False, MsgBoxStyle.Information, False)

        End Try

    End Sub

    ' Spin Down Method (stops the thread)
    Public Sub SpinDown()
        ' This function just spins down the thread that we no longer require

        Try

            ' Set Thread Object to Nothing
            _thread = Nothing

            ' Force Garbage Collection Process
            GC.Collect()

            ' Send a message to the Debug Log
            sub_DebugMessage("	CompareApps: Thread spun down safely",
                             False, MsgBoxStyle.Information, False)

        Catch ex As Exception

            ' Send a message to the Debug Log
            sub_DebugMessage("	CompareApps: ERROR: Unable to spin down Thread: " & ex.Message,
                             False, MsgBoxStyle.Information, False)

        End Try

    End Sub

    ' Start Method (this is where the code starts running - from SpinUp)
    Private Sub _Start()

        ' Finally runs on success and on failure, so Finished is raised once per run, after
        ' ThreadComplete is set. Handlers run on this background thread, so Windows Forms code in
        ' them has to marshal to the UI thread.
        Try

            ' Send a message to the Debug Log
            sub_DebugMessage("	CompareApps: Enumerating Installed and Policy Applications...",
                             False, MsgBoxStyle.Information, False)

            ' Get Start Time for later time execution
            Dim dtm_StartTime As DateTime = Now

            Dim struct_PolicyApp As struct_PolicyApplication
            ' Each policy entry scans the whole installed list. An excluded user or group skips
            ' that scan only for this entry.
            For Each struct_PolicyApp In _arr_PolicyApplications

                Dim bln_UserExcluded As Boolean = False
                Dim bln_GroupExcluded As Boolean = False

                ' Check for any user (policy) exclusions
                If struct_PolicyApp.ExclusionUsers <> Nothing Then

                    ' Split string into array
                    Dim arr_UserExclusions = struct_PolicyApp.ExclusionUsers.Split(";"c)

                    ' `<> Nothing` is also False for an empty string, so an empty exclusion list
                    ' skips this loop. The loop does not stop at the first hit, so every matching
                    ' entry is logged.
                    For Each str_User In arr_UserExclusions

                        ' If current username matched exclusion list, do nothing (exclude)
                        If str_User.ToUpper = str_EnvDomainUserName.ToUpper Then
                            ' Usernames are compared against str_EnvDomainUserName without regard
                            ' to case.
                            sub_DebugMessage("	CompareApps: User Exclusion (" & str_User & ") for Application: " & struct_PolicyApp.Name,
                                         False, MsgBoxStyle.Information, False)
                            bln_UserExcluded = True
                        End If

                    Next

                End If

                ' Check for any group (policy) exclusions
                If struct_PolicyApp.ExclusionGroups <> Nothing Then

                    ' Split string into array
                    Dim arr_GroupExclusions = struct_PolicyApp.ExclusionGroups.Split(";"c)

                    ' As with users, there is no early exit, so func_MemberOfADGroup is called for
                    ' every listed group even after a match.
                    For Each str_Group In arr_GroupExclusions

                        ' If user is a member of a group in the (policy) exclusion list, do nothing (exclude)
                        If func_MemberOfADGroup(str_Group) Then
                            sub_DebugMessage("	CompareApps: Group Exclusion (" & str_Group & ") for Application: " & struct_PolicyApp.Name,
                                         False, MsgBoxStyle.Information, False)
                            bln_GroupExcluded = True
                        End If

                    Next

                End If

                ' If the User/Group is excluded from the compliance check, then we skip this safely (due to policy settings)
                If bln_UserExcluded Or bln_GroupExcluded Then
                Else

                    Dim struct_InstApp As struct_InstalledApplication
                    ' Updates are filtered out before any name test, so no policy entry can match
                    ' a name containing "KB" or "K" followed by digits, "Cumulative Update",
                    ' "Security Update" or "Hotfix". These tests are case-sensitive and match
                    ' anywhere in the name.
                    For Each struct_InstApp In _arr_InstalledApplications

                        ' Filter out Updates so we only check user-initiated software
                        If Regex.IsMatch(struct_InstApp.Name, "KB?\d+") Then
                            Continue For
                        ElseIf struct_InstApp.Name.Contains("Cumulative Update") Then
                            Continue For
                        ElseIf struct_InstApp.Name.Contains("Security Update") Then
                            Continue For
                        ElseIf struct_InstApp.Name.Contains("Hotfix") Then
                            Continue For
                        End If

                        ' Check if Installed Application name matches one in our list
                        Dim bln_NameMatch As Boolean = False
                        ' Partial matching tests whether the policy name is contained in the
                        ' installed name, ignoring case, e.g. policy "Reader" matches installed
                        ' "PDF Reader 11".
                        If struct_PolicyApp.NamePartialMatch Then
                            ' ####################################################
                            ' Use a partial name match
                            ' - If the policy name is contained in the installed application name (ignore case)
                            ' ####################################################
                            If struct_InstApp.Name.ToUpper.Contains(struct_PolicyApp.Name.ToUpper) Then
                                sub_DebugMessage("	CompareApps: Application Partial Name Match. Installed: " & struct_InstApp.Name & " - Policy: " & struct_PolicyApp.Name,
                                                 False, MsgBoxStyle.Information, False)
                                bln_NameMatch = True
                            End If
                        Else
                            ' ####################################################
                            ' Use a strict name match
                            ' - If the policy name matches the installed application name (ignore case)
                            ' ####################################################
                            If struct_PolicyApp.Name.ToUpper = struct_InstApp.Name.ToUpper Then
                                sub_DebugMessage("	CompareApps: Application Name Match. Installed: " & struct_InstApp.Name & " - Policy: " & struct_PolicyApp.Name,
                                                 False, MsgBoxStyle.Information, False)
                                bln_NameMatch = True
                            End If
                        End If

                        ' If name match found, check if their version is older than expected
                        If bln_NameMatch Then

                            ' Check if the installed version is older than our (lowest) expected version
                            If func_AppOlderThanCompliance(struct_InstApp.Version, struct_PolicyApp.PolicyVersion) Then

                                ' Send a message to the Debug Log
                                If struct_PolicyApp.PolicyVersion <> Nothing Then
                                    sub_DebugMessage("	CompareApps: Restricted Version Policy (" & struct_PolicyApp.PolicyReason & " ) - Installed Version: " & struct_InstApp.Version & " - Policy Version: " & struct_PolicyApp.PolicyVersion,
                                                     False, MsgBoxStyle.Information, False)
                                Else
                                    ' Reached when PolicyVersion is empty or Nothing, meaning the
                                    ' program is restricted whatever its version.
                                    sub_DebugMessage("	CompareApps: Restricted Installation Policy (" & struct_PolicyApp.PolicyReason & ")",
                                                     False, MsgBoxStyle.Information, False)
                                End If

                                ' By default, we pick up the uninstall string from the registry, but if it's a Windows Installer given the uninstall string will be blank
                                Dim str_UninstallString As String = Nothing
                                ' For Windows Installer entries str_UninstallString stays Nothing,
                                ' and the action entry carries WindowsInstallerGUID instead.
                                If Not struct_InstApp.WindowsInstaller Then

                                    ' Use the uninstall string from our policy, where it gives one
                                    If struct_PolicyApp.UninstallString <> Nothing Then
                                        ' With UninstallStringSupplement set, the policy text is
                                        ' appended after one space to the registry command.
                                        ' Otherwise it replaces the registry command entirely.
                                        If struct_PolicyApp.UninstallStringSupplement Then

                                            str_UninstallString = struct_InstApp.UninstallString & " " & struct_PolicyApp.UninstallString
                                            sub_DebugMessage("	CompareApps: Default Uninstall String: " & struct_InstApp.UninstallString & " - Supplement: " & struct_PolicyApp.UninstallString,
                                                             False, MsgBoxStyle.Information, False)
                                        Else
                                            str_UninstallString = struct_PolicyApp.UninstallString
                                            sub_DebugMessage("	CompareApps: Replacement Uninstall String: " & struct_PolicyApp.UninstallString,
                                                             False, MsgBoxStyle.Information, False)
                                        End If
                                    Else
                                        str_UninstallString = struct_InstApp.UninstallString
                                        sub_DebugMessage("	CompareApps: Default Uninstall String: " & str_UninstallString,
                                                         False, MsgBoxStyle.Information, False)
                                    End If
                                Else
                                    sub_DebugMessage("	CompareApps: Windows Installer GUID: " & struct_InstApp.WindowsInstallerGUID,
                                                     False, MsgBoxStyle.Information, False)
                                End If

                                ' Application out of date, need to add to Action List
                                sub_DebugMessage("	CompareApps: Adding Application to the Action List...",
                                                 False, MsgBoxStyle.Information, False)
                                ' Entries already on the list are not checked for, so an installed
                                ' program matched by two policy entries is added twice.
                                _arr_ActionApplications.Add(New struct_ActionApplication(struct_InstApp.Name,
                                                                    struct_PolicyApp.NamePartialMatch,
                                                                    struct_InstApp.Version,
                                                                    struct_PolicyApp.PolicyVersion,
                                                                    struct_PolicyApp.PolicyReason,
                                                                    struct_InstApp.WindowsInstaller,
                                                                    struct_InstApp.WindowsInstallerGUID,
                                                                    str_UninstallString,
                                                                    struct_PolicyApp.Silent))
                            Else

                                sub_DebugMessage("	CompareApps: Installed Version (" & struct_InstApp.Version & ") in line with Policy Version (" & struct_PolicyApp.PolicyVersion & ")",
                                                 False, MsgBoxStyle.Information, False)

                            End If

                        End If

                    Next struct_InstApp

                End If

            Next struct_PolicyApp

            ' Calculate Total Time Required
            Dim dbl_ExecutionTime = Math.Round((Now - dtm_StartTime).TotalSeconds, 2)

            ' Send a message to the Debug Log
            sub_DebugMessage("	CompareApps: Comparison Completed Successfully" & " (took " & dbl_ExecutionTime & " seconds)",
                             False, MsgBoxStyle.Information, False)

        Catch ex As Exception

            ' Send a message to the Debug Log
            sub_DebugMessage("	CompareApps: ERROR: Unable to compare Application Lists. Error: " & ex.Message,
                             False, MsgBoxStyle.Information, False)

            ' Update Finished Properties
            _bln_ThreadFailed = True

        Finally

            ' Update Finished Properties
            _bln_ThreadComplete = True

            ' Fire off an event to let the main thread know we're Finished
            RaiseEvent Finished()

        End Try

    End Sub

    ' Function to return whether or not version is older than policy
    Private Function func_AppOlderThanCompliance(ByVal str_AppVersionCurrent As String, ByVal str_AppVersionCompliance As String) As Boolean

        ' If no set expectation, exit as non-compliant (older than expected)
        If str_AppVersionCompliance = Nothing Then
            ' VB string = treats "" the same as Nothing, so an empty PolicyVersion also returns
            ' here. Every name match is then reported, which is how a policy entry bans a program
            ' outright rather than setting a minimum version.
            Return True
        End If

        ' Default Current Version to 0 if no version is specified
        If str_AppVersionCurrent = Nothing Then
            ' Assigning the number 0 stores the string "0", so an unversioned install counts as
            ' older than any compliance version with a non-zero segment.
            str_AppVersionCurrent = 0
        End If

        ' Replace Underscores with Dots
        Dim str_AppVersionCurrentCopy As String = Regex.Replace(str_AppVersionCurrent, "_", ".")
        ' Underscores become dots before the strip below, e.g. "4_1_2" becomes "4.1.2". Stripping
        ' first would delete them and merge the segments into "412".
        Dim str_AppVersionComplianceCopy As String = Regex.Replace(str_AppVersionCompliance, "_", ".")

        ' Strip all Non-version parts from string (letters, accents etc)
        str_AppVersionCurrentCopy = Regex.Replace(str_AppVersionCurrentCopy, "[^0-9\.]", String.Empty)
        ' Everything except digits and dots is removed, e.g. "v2.5b" becomes "2.5", so letter
        ' suffixes never affect the result.
        str_AppVersionComplianceCopy = Regex.Replace(str_AppVersionComplianceCopy, "[^0-9\.]", String.Empty)

        ' Split arrays at the dots
        Dim arr_AppVersionCurrent As String() = Split(str_AppVersionCurrentCopy, ".")
        ' A segment above Integer.MaxValue makes Integer.Parse throw out of this function. _Start
        ' catches it, sets ThreadFailed and checks no further policy entries.
        Dim arr_AppVersionCompliance As String() = Split(str_AppVersionComplianceCopy, ".")

        ' Do simple loop comparison to see if available version is older than installed
        Dim bln_GreaterVersion As Boolean = False
        ' The loop runs over the longer of the two versions, and a missing or empty segment on
        ' either side counts as 0, so "2" against "2.5" returns True at 0 < 5. The first segment
        ' that differs decides: "10.2.1" against "10.3" returns True at 2 < 3, while "2.0" against
        ' "1.5" sets bln_GreaterVersion at 2 > 1, so the later 0 < 5 no longer returns True and
        ' the result is False.
        For i = 0 To Math.Max(arr_AppVersionCurrent.Length, arr_AppVersionCompliance.Length) - 1

            ' Set Default Value for Array Comparison (to avoid error)
            Dim int_ArrayCompliance As Integer = 0
            Dim int_ArrayCurrent As Integer = 0

            ' Check if we have values to compare
            If (arr_AppVersionCompliance.Length > i) AndAlso (arr_AppVersionCompliance(i) <> Nothing) Then

                ' Set Value for Array Comparison
                int_ArrayCompliance = Integer.Parse(arr_AppVersionCompliance(i))

            End If

            If (arr_AppVersionCurrent.Length > i) AndAlso (arr_AppVersionCurrent(i) <> Nothing) Then
                int_ArrayCurrent = Integer.Parse(arr_AppVersionCurrent(i))
            End If

            ' Comparison section
            If int_ArrayCurrent < int_ArrayCompliance Then

                ' If version already identified as higher, no point in checking
                If bln_GreaterVersion Then

                    ' Check if greater version
                    If int_ArrayCurrent > int_ArrayCompliance Then

                        ' Set Greater Version to True
                        bln_GreaterVersion = True

                    End If

                Else

                    ' Determine that Application Version is Older fast, to speed up compliance run time
                    Return True

                End If

            ElseIf int_ArrayCurrent > int_ArrayCompliance Then

                ' Set Greater Version to True
                bln_GreaterVersion = True

            End If

        Next i

        ' No older version string could be identified if we got to this far, so App cannot be older than Compliance
        Return False

    End Function

End Class
