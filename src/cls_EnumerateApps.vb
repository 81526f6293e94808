' Builds a list of installed applications from the registry Uninstall keys on a background thread,
' and separately answers whether one named application is installed. SpinUp starts a thread that
' runs _Start, which calls _EnumApplications to fill the shared list and then always raises
' Finished. Callers read Applications and ThreadFailed after that event. ThreadComplete turns True
' only when SpinDown runs. IsAppInstalled reads the registry directly on the caller's thread and
' does not use the list, but it can also set the failure flag.
Imports System.Threading
Imports Microsoft.Win32
Public Class cls_EnumerateApps

#Region "Private Properties"

    ''' <summary>
    ''' Holds only the most recent worker thread; starting again overwrites it without waiting for
    ''' an earlier thread.
    ''' </summary>
    Private _thread As Thread

    ''' <summary>
    ''' Written by both the worker thread and IsAppInstalled, and read by callers without any
    ''' locking.
    ''' </summary>
    Private _bln_ThreadFailed As Boolean = False
    Private _bln_ThreadComplete As Boolean = False

    ''' <summary>
    ''' Filled only by _EnumApplications and never cleared, so its entries build up across runs.
    ''' </summary>
    Private _arr_Applications As New ArrayList

#End Region

#Region "Public Properties"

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
    ''' Returns the same list the worker adds to, not a copy, so reading it before Finished may show
    ''' a partial result.
    ''' </summary>
    Public ReadOnly Property Applications As ArrayList
        Get
            Return _arr_Applications
        End Get
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised from the worker thread, so handlers run on that thread and not on the UI thread.
    ''' </summary>
    Public Event Finished()


#End Region

#Region "Subs"

    ''' <summary>
    ''' Resets the flags and starts a new worker thread. Because the list is kept and names are
    ''' deduplicated, a second run adds only applications whose names are not already present.
    ''' </summary>
    Public Sub SpinUp()
        Try

            ' Only the completion and failure flags are reset here. The list keeps its earlier
            ' entries.
            _bln_ThreadComplete = False
            _bln_ThreadFailed = False

            Dim st As New ThreadStart(AddressOf _Start)
            _thread = New Thread(st)
            ' As a background thread it does not keep the process alive at exit.
            _thread.IsBackground = True
            _thread.Start()

            sub_DebugMessage("	EnumApps: Thread spun up safely", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage("	EnumApps: ERROR: Unable to spin up Thread: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
    End Sub

    ''' <summary>
    ''' Thread entry point. _EnumApplications catches its own errors, so this Catch sees only
    ''' exceptions raised outside that method's Try.
    ''' </summary>
    Private Sub _Start()
        Try

            _EnumApplications()

        Catch ex As Exception
            sub_DebugMessage("	EnumApps: ERROR: Unable to enumerate applications. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
            _bln_ThreadFailed = True
        Finally

            ' Runs on success and on failure alike, so listeners must check ThreadFailed to tell
            ' the two apart.
            RaiseEvent Finished()

        End Try
    End Sub

    ''' <summary>
    ''' Scans four Uninstall locations in a fixed order: HKLM, HKCU, then the Wow6432Node copies of
    ''' each. Because a name already in the list is skipped, the first location holding a display
    ''' name decides which entry is kept.
    ''' </summary>
    Private Sub _EnumApplications()

        Try

            sub_DebugMessage("	EnumApps: Enumerating installed applications...", False, MsgBoxStyle.Information, False)

            ' Used only to log how long the scan took.
            Dim dt_TimeStamp As DateTime = Now()

            Dim key_HKLM As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
            Dim key_HKCU As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")

            If Not key_HKLM Is Nothing Then
                ' Subkeys are visited in reverse order, so if subkeys "A" and "B" both show the
                ' name "Foo", the entry from "B" is the one kept.
                For Each str_Key As String In key_HKLM.GetSubKeyNames.Reverse
                    Using newKey As RegistryKey = key_HKLM.OpenSubKey(str_Key)

                        ' Entries lacking either a display name or an uninstall string are left
                        ' out of the list.
                        If Not newKey.GetValue("DISPLAYNAME") = Nothing And _
                           Not newKey.GetValue("UNINSTALLSTRING") = Nothing Then

                            Dim bln_Exists As Boolean = False

                            ' Compares names without regard to case and scans the whole list for
                            ' each subkey, so the cost grows with the number of entries already
                            ' collected.
                            For Each app As struct_InstalledApplication In _arr_Applications
                                If newKey.GetValue("DISPLAYNAME").ToString.ToUpper = app.Name.ToUpper Then bln_Exists = True
                            Next

                            If bln_Exists Then Continue For

                            ' An uninstall string containing "msiexec" in any case is stored with
                            ' True and the subkey name, with no uninstall string. Any other
                            ' uninstall string is stored with False and the command itself.
                            If Not newKey.GetValue("UNINSTALLSTRING").ToString.ToUpper.Contains("MSIEXEC") Then
                                _arr_Applications.Add(New struct_InstalledApplication(newKey.GetValue("DISPLAYNAME"), newKey.GetValue("DISPLAYVERSION"), False, Nothing, newKey.GetValue("UNINSTALLSTRING")))
                            Else
                                _arr_Applications.Add(New struct_InstalledApplication(newKey.GetValue("DISPLAYNAME"), newKey.GetValue("DISPLAYVERSION"), True, str_Key, Nothing))
                            End If
                        End If
                    End Using
                Next
                ' Reached only when the loop finishes; the HKCU scan below follows the same
                ' pattern.
                key_HKLM.Close()
            End If

            ' Any name already collected from HKLM is skipped here, so a machine-wide entry takes
            ' priority over a per-user one with the same name.
            If Not key_HKCU Is Nothing Then
                For Each str_Key As String In key_HKCU.GetSubKeyNames.Reverse
                    Using newKey As RegistryKey = key_HKCU.OpenSubKey(str_Key)

                        If Not newKey.GetValue("DISPLAYNAME") = Nothing And _
                           Not newKey.GetValue("UNINSTALLSTRING") = Nothing Then

                            Dim bln_Exists As Boolean = False

                            For Each app As struct_InstalledApplication In _arr_Applications
                                If newKey.GetValue("DISPLAYNAME").ToString.ToUpper = app.Name.ToUpper Then bln_Exists = True
                            Next

                            If bln_Exists Then Continue For

                            If Not newKey.GetValue("UNINSTALLSTRING").ToString.ToUpper.Contains("MSIEXEC") Then
                                _arr_Applications.Add(New struct_InstalledApplication(newKey.GetValue("DISPLAYNAME"), newKey.GetValue("DISPLAYVERSION"), False, Nothing, newKey.GetValue("UNINSTALLSTRING")))
                            Else
                                _arr_Applications.Add(New struct_InstalledApplication(newKey.GetValue("DISPLAYNAME"), newKey.GetValue("DISPLAYVERSION"), True, str_Key, Nothing))
                            End If
                        End If
                    End Using
                Next
                key_HKCU.Close()
            End If

            ' The Wow6432Node keys are read only when the architecture text contains "64";
            ' otherwise only the two keys above are scanned.
            If str_OSArchitecture.Contains("64") Then
                Dim key_HKLM64 As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall")
                Dim key_HKCU64 As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall")

                If Not key_HKLM64 Is Nothing Then
                    For Each str_Key As String In key_HKLM64.GetSubKeyNames.Reverse
                        Using newKey As RegistryKey = key_HKLM64.OpenSubKey(str_Key)

                            If Not newKey.GetValue("DISPLAYNAME") = Nothing And _
                               Not newKey.GetValue("UNINSTALLSTRING") = Nothing Then

                                Dim bln_Exists As Boolean = False

                                For Each app As struct_InstalledApplication In _arr_Applications
                                    If newKey.GetValue("DISPLAYNAME").ToString.ToUpper = app.Name.ToUpper Then bln_Exists = True
                                Next

                                If bln_Exists Then Continue For

                                If Not newKey.GetValue("UNINSTALLSTRING").ToString.ToUpper.Contains("MSIEXEC") Then
                                    _arr_Applications.Add(New struct_InstalledApplication(newKey.GetValue("DISPLAYNAME"), newKey.GetValue("DISPLAYVERSION"), False, Nothing, newKey.GetValue("UNINSTALLSTRING")))
                                Else
                                    _arr_Applications.Add(New struct_InstalledApplication(newKey.GetValue("DISPLAYNAME"), newKey.GetValue("DISPLAYVERSION"), True, str_Key, Nothing))
                                End If
                            End If
                        End Using
                    Next
                    key_HKLM64.Close()
                End If

                If Not key_HKCU64 Is Nothing Then
                    For Each str_Key As String In key_HKCU64.GetSubKeyNames.Reverse
                        Using newKey As RegistryKey = key_HKCU64.OpenSubKey(str_Key)

                            If Not newKey.GetValue("DISPLAYNAME") = Nothing And _
                               Not newKey.GetValue("UNINSTALLSTRING") = Nothing Then

                                Dim bln_Exists As Boolean = False

                                For Each app As struct_InstalledApplication In _arr_Applications
                                    If newKey.GetValue("DISPLAYNAME").ToString.ToUpper = app.Name.ToUpper Then bln_Exists = True
                                Next

                                If bln_Exists Then Continue For

                                If Not newKey.GetValue("UNINSTALLSTRING").ToString.ToUpper.Contains("MSIEXEC") Then
                                    _arr_Applications.Add(New struct_InstalledApplication(newKey.GetValue("DISPLAYNAME"), newKey.GetValue("DISPLAYVERSION"), False, Nothing, newKey.GetValue("UNINSTALLSTRING")))
                                Else
                                    _arr_Applications.Add(New struct_InstalledApplication(newKey.GetValue("DISPLAYNAME"), newKey.GetValue("DISPLAYVERSION"), True, str_Key, Nothing))
                                End If
                            End If
                        End Using
                    Next
                    key_HKCU64.Close()
                End If
            End If

            ' Rounds to two decimal places, so an elapsed time of 1.23456 seconds is logged as
            ' 1.23.
            Dim dbl_TimeElapsed = Math.Round((Now - dt_TimeStamp).TotalSeconds, 2)

            sub_DebugMessage("	EnumApps: Registry enumeration was successful (took " & dbl_TimeElapsed & " seconds)", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            ' An error in any location ends the whole scan, so later locations are not read and
            ' the list keeps only what was added before the error.
            sub_DebugMessage("	EnumApps: ERROR: Unable to enumerate the Registry. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
            _bln_ThreadFailed = True
        End Try
    End Sub

    ''' <summary>
    ''' Drops the reference to the thread and forces a garbage collection. This does not stop a
    ''' thread that is still running.
    ''' </summary>
    Public Sub SpinDown()
        Try

            _thread = Nothing
            GC.Collect()

            sub_DebugMessage("	EnumApps: Thread spun down safely", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage("	EnumApps: ERROR: Unable to spin down Thread: " & ex.Message, False, MsgBoxStyle.Information, False)
        Finally
            ' ThreadComplete becomes True only here, even when the code in the Try fails.
            _bln_ThreadComplete = True
        End Try
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns True at the first display name that matches, checking HKLM, HKCU and then, on
    ''' 64-bit, the two Wow6432Node keys. Unlike the list scan, an entry needs no uninstall string
    ''' to count.
    ''' </summary>
    Public Function IsAppInstalled(ByVal str_AppName As String, ByVal bln_AppNamePartialMatch As Boolean) As Boolean
        Try

            Using key_HKLM As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
                If Not key_HKLM Is Nothing Then
                    For Each str_Key As String In key_HKLM.GetSubKeyNames
                        Using newKey As RegistryKey = key_HKLM.OpenSubKey(str_Key)

                            If Not newKey.GetValue("DISPLAYNAME") = Nothing Then
                                If bln_AppNamePartialMatch Then
                                    ' Partial match is a case-insensitive substring test, so
                                    ' "office" matches "Microsoft Office Professional". An empty
                                    ' search name matches the first entry that has any display
                                    ' name.
                                    If Not newKey.GetValue("DISPLAYNAME").ToString.ToUpper.Contains(str_AppName.ToUpper) Then Continue For
                                    Return True
                                Else
                                    ' Exact match needs the whole name to be equal apart from
                                    ' case, so "office" does not match "Microsoft Office
                                    ' Professional".
                                    If newKey.GetValue("DISPLAYNAME").ToString.ToUpper = str_AppName.ToUpper Then Return True
                                End If
                            End If
                        End Using
                    Next
                End If
            End Using

        Catch ex As Exception
            sub_DebugMessage("	EnumApps: ERROR: Unable to enumerate the Registry at HKLM. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
            ' Each location has its own Try, so a failure here is logged and flagged, and the
            ' search still goes on to the next location.
            _bln_ThreadFailed = True
        End Try

        Try

            Using key_HKCU As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
                If Not key_HKCU Is Nothing Then
                    For Each str_Key As String In key_HKCU.GetSubKeyNames
                        Using newKey As RegistryKey = key_HKCU.OpenSubKey(str_Key)

                            If Not newKey.GetValue("DISPLAYNAME") = Nothing Then
                                If bln_AppNamePartialMatch Then
                                    If Not newKey.GetValue("DISPLAYNAME").ToString.ToUpper.Contains(str_AppName.ToUpper) Then Continue For
                                    Return True
                                Else
                                    If newKey.GetValue("DISPLAYNAME").ToString.ToUpper = str_AppName.ToUpper Then Return True
                                End If
                            End If
                        End Using
                    Next
                End If
            End Using

        Catch ex As Exception
            sub_DebugMessage("	EnumApps: ERROR: Unable to enumerate the Registry at HKCU. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
            _bln_ThreadFailed = True
        End Try

        ' Uses the same architecture test as the list scan, so both search the same set of
        ' locations.
        If str_OSArchitecture.Contains("64") Then
            Try

                Using key_HKLM64 As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall")
                    If Not key_HKLM64 Is Nothing Then
                        For Each str_Key As String In key_HKLM64.GetSubKeyNames
                            Using newKey As RegistryKey = key_HKLM64.OpenSubKey(str_Key)

                                If Not newKey.GetValue("DISPLAYNAME") = Nothing Then
                                    If bln_AppNamePartialMatch Then
                                        If Not newKey.GetValue("DISPLAYNAME").ToString.ToUpper.Contains(str_AppName.ToUpper) Then Continue For
                                        Return True
                                    Else
                                        If newKey.GetValue("DISPLAYNAME").ToString.ToUpper = str_AppName.ToUpper Then Return True
                                    End If
                                End If
                            End Using
                        Next
                    End If
                End Using

            Catch ex As Exception
                sub_DebugMessage("	EnumApps: ERROR: Unable to enumerate the Registry at HKLM64. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
                _bln_ThreadFailed = True
            End Try

            Try

                Using key_HKCU64 As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall")
                    If Not key_HKCU64 Is Nothing Then
                        For Each str_Key As String In key_HKCU64.GetSubKeyNames
                            Using newKey As RegistryKey = key_HKCU64.OpenSubKey(str_Key)

                                If Not newKey.GetValue("DISPLAYNAME") = Nothing Then
                                    If bln_AppNamePartialMatch Then
                                        If Not newKey.GetValue("DISPLAYNAME").ToString.ToUpper.Contains(str_AppName.ToUpper) Then Continue For
                                        Return True
                                    Else
                                        If newKey.GetValue("DISPLAYNAME").ToString.ToUpper = str_AppName.ToUpper Then Return True
                                    End If
                                End If
                            End Using
                        Next
                    End If
                End Using

            Catch ex As Exception
                sub_DebugMessage("	EnumApps: ERROR: Unable to enumerate the Registry at HKCU64. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
                _bln_ThreadFailed = True
            End Try
        End If

        ' Reached when no location matched or every location failed; callers can tell these apart
        ' only through ThreadFailed.
        Return False
    End Function

#End Region

End Class
