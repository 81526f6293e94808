' Holds the application's shared state and helpers. Module-level fields read settings, machine
' identity, locale separators and log paths once when the module loads, and the subs and functions
' use them to log, start up, shut down, encrypt and decrypt files, check cached group membership
' and query WMI. sub_AppInitialise must run before log lines can reach disk, because
' sub_DebugMessage writes to the file only once obj_LogFile is open; sub_AppShutdown closes that
' file and ends the process. func_MemberOfADGroup reads an encrypted XML list through
' func_DecryptFile, which uses the shared cipher and key objects. A second module declares three
' value-type records for installed, policy and action applications.
Imports System.Runtime.InteropServices

Module mdl_Globals

#Region " Global Variables "

    ''' <summary>
    ''' Version info read from the running executable; its FileVersion goes into the main form title
    ''' and the log header.
    ''' </summary>
    Public fvi_AppVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
    ''' <summary>
    ''' Copied from settings once at load. sub_AppInitialise sets it to False if the log file cannot
    ''' be opened, so code should read this field rather than My.Settings to learn whether logging
    ''' is active.
    ''' </summary>
    Public bln_SettingsLoggingEnabled As Boolean = My.Settings.SettingsLoggingEnabled
    Public str_SettingsLoggingBaseLocation As String = My.Settings.SettingsLoggingBaseLocation
    Public str_SettingsCompanyDisclaimer As String = My.Settings.SettingsCompanyDisclaimerText

    ''' <summary>
    ''' Read from the process environment, so it reports the architecture the running process sees,
    ''' which can be x86 for a 32-bit process on 64-bit Windows.
    ''' </summary>
    Public str_OSArchitecture As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
    ''' <summary>
    ''' Converting 1.1 to a string uses the current culture, so the second character is the decimal
    ''' separator: "1.1" gives "." and "1,1" gives ",".
    ''' </summary>
    Public str_OSLocaleDecimal As String = Mid(1.1, 2, 1)
    ''' <summary>
    ''' Swaps the two separators by arithmetic: Asc(".") is 46, and 90 - 46 = 44 is ","; Asc(",") is
    ''' 44, and 90 - 44 = 46 is ".".
    ''' </summary>
    Public str_OSLocaleComma As String = Chr(90 - Asc(str_OSLocaleDecimal))

    Public str_EnvComputerName As String = My.Computer.Name
    ''' <summary>
    ''' Fields initialise in declaration order, so str_EnvComputerName is already set when
    ''' func_GetWMIInformation builds its scope path. Any WMI error here reaches only the console,
    ''' because no log file is open yet.
    ''' </summary>
    Public str_EnvComputerSerial As String = func_GetWMIInformation("Win32_BIOS", "SerialNumber")
    Public str_EnvDomainName As String = Environment.UserDomainName
    Public str_EnvDomainUserName As String = Replace(My.User.CurrentPrincipal.Identity.Name, str_EnvDomainName & "\", "", , , CompareMethod.Text)

    ''' <summary>
    ''' Captured at module load; sub_AppShutdown subtracts it from Now to report running time.
    ''' </summary>
    Public dtm_AppStartTime As DateTime = Now
    ''' <summary>
    ''' Stays Nothing until sub_AppInitialise opens it. sub_DebugMessage checks for Nothing, so
    ''' earlier calls write only to the console.
    ''' </summary>
    Public obj_LogFile As IO.TextWriter
    Public str_AppFolder As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' GetFullPath resolves a relative base location against the current working directory.
    ''' </summary>
    Public str_LogFolder As String = IO.Path.Combine(IO.Path.GetFullPath(str_SettingsLoggingBaseLocation), My.Resources.App_LogFolder)
    ''' <summary>
    ''' Builds a date-stamped name as yyyyMMdd: Right("0" &amp; 3, 2) gives "03" and Right("0" &amp;
    ''' 12, 2) gives "12". Each day therefore gets its own log file.
    ''' </summary>
    Public str_LogFile As String = IO.Path.Combine(str_LogFolder, My.Resources.App_LogFile & "_" & Today.Year & Right("0" & Today.Month, 2) & Right("0" & Today.Day, 2) & ".Log")

    ''' <summary>
    ''' sub_EncryptFile and func_DecryptFile share this provider and enc_Key, so a file decrypts
    ''' only with the same provider and key that encrypted it.
    ''' </summary>
    Public enc_SymmetricType As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
    Public enc_Key As New Encryption.Data("ENCRYPTION_KEY_PLACEHOLDER")

    ''' <summary>
    ''' The SQL connection fields start empty or off, and nothing in this module reads them.
    ''' </summary>
    Public SQLLogging As New cls_SQLLogging
    Public bln_SQLLogging As Boolean = False
    Public str_SQLServer As String = Nothing
    Public str_SQLDatabase As String = Nothing
    Public bln_SQLTrustedAuth As Boolean = False
    Public str_SQLUsername As String = Nothing
    Public str_SQLPassword As String = Nothing

    ''' <summary>
    ''' Both flags start True, and nothing in this module reads them.
    ''' </summary>
    Public bln_ReportOnlyMode As Boolean = True
    Public bln_SilentMode As Boolean = True

#End Region

#Region " Disable Form Close Button "

    ''' <summary>
    ''' Win32 user32 calls used by DisableCloseButton to edit a window's system menu.
    ''' </summary>
    Private Declare Function RemoveMenu Lib "user32" (ByVal hMenu As IntPtr, ByVal nPosition As Integer, ByVal wFlags As Integer) As IntPtr
    Private Declare Function GetSystemMenu Lib "user32" (ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    Private Declare Function GetMenuItemCount Lib "user32" Alias "GetMenuItemCount" (ByVal hMenu As IntPtr) As Integer
    Private Declare Function DrawMenuBar Lib "user32" (ByVal hwnd As IntPtr) As Boolean

    ''' <summary>
    ''' MF_BYPOSITION makes RemoveMenu treat nPosition as a zero-based index rather than a command
    ''' ID.
    ''' </summary>
    Const MF_BYPOSITION As Integer = &H400
    Const MF_REMOVE As Integer = &H1000
    Const MF_DISABLED As Integer = &H2

    ''' <summary>
    ''' Removes the last two entries of the window's system menu by position. On a standard system
    ''' menu these are the separator and Close, so the title-bar close button is disabled as well.
    ''' </summary>
    Public Sub DisableCloseButton(ByVal hwnd As IntPtr)
        Dim hMenu As IntPtr
        hMenu = GetSystemMenu(hwnd, False)
        Dim cnt As Integer = GetMenuItemCount(hMenu)
        ' cnt is read only once. After the last item is removed, cnt - 2 becomes the new last
        ' item, so the two calls remove the final two entries in turn.
        RemoveMenu(hMenu, cnt - 1, MF_BYPOSITION Or MF_DISABLED)
        RemoveMenu(hMenu, cnt - 2, MF_BYPOSITION Or MF_DISABLED)
        ' The title bar is not repainted until DrawMenuBar is called, so the change would not show
        ' straight away without it.
        DrawMenuBar(hwnd)
    End Sub

#End Region

#Region " Start Subs "

#Region " Subs - DebugMessage "

    ''' <summary>
    ''' Always writes to the console. The message goes to the log file, and is flushed at once so it
    ''' survives a crash, only when logging is enabled and the file is open. Called with no
    ''' argument, it writes a blank line.
    ''' </summary>
    Public Sub sub_DebugMessage(Optional ByVal str_DebugMessage As String = Nothing, Optional ByVal bln_DisplayError As Boolean = False, Optional ByVal mbs_Style As MsgBoxStyle = MsgBoxStyle.Information, Optional ByVal bln_BugReport As Boolean = False)

        Console.WriteLine(str_DebugMessage)

        If bln_SettingsLoggingEnabled = True Then
            If obj_LogFile IsNot Nothing Then
                obj_LogFile.WriteLine(str_DebugMessage)
                obj_LogFile.Flush()

                If bln_DisplayError = True Then
                    ' Shown only when logging is active and the file is open, so bln_DisplayError
                    ' has no visible effect otherwise. Tabs used to indent log lines are stripped.
                    ' vbOKOnly adds 0 to the style, and vbMsgBoxSetForeground brings the box to
                    ' the front.
                    MsgBox(str_DebugMessage.Replace(vbTab, Nothing), mbs_Style + vbOKOnly + vbMsgBoxSetForeground, My.Resources.App_Title)
                End If

            End If
        End If

    End Sub

#End Region

#Region " Subs - AppInitialise "

    ''' <summary>
    ''' Opens the daily log file when logging is enabled, then writes a header and machine details
    ''' and sets the main form's title and disclaimer. The "Running in Debug Mode" and "Initialising
    ''' logfile..." lines go only to the console, because obj_LogFile is still Nothing when they
    ''' run.
    ''' </summary>
    Public Sub sub_AppInitialise()

        If bln_SettingsLoggingEnabled = True Then
            sub_DebugMessage("Running in Debug Mode")

            Try
                ' Creates the log folder on first run. GetFullPath has already resolved the
                ' folder's location when the module loaded.
                If My.Computer.FileSystem.DirectoryExists(str_LogFolder) = False Then
                    My.Computer.FileSystem.CreateDirectory(str_LogFolder)
                End If

                Try
                    sub_DebugMessage("Initialising logfile...")
                    ' The True argument opens the file in append mode, so several runs on the same
                    ' day add to one file.
                    obj_LogFile = My.Computer.FileSystem.OpenTextFileWriter(str_LogFile, True)
                Catch ex As Exception
                    ' Rethrows so that a folder failure and a file failure both reach the single
                    ' outer handler, which shows one warning.
                    Throw New Exception(ex.Message)
                End Try

            Catch ex As Exception
                MessageBox.Show("Unable to create Debug log file: " & ex.Message & ". Debugging switched off", My.Resources.App_Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' Turning logging off here makes later sub_DebugMessage calls and sub_AppShutdown
                ' skip the file entirely.
                bln_SettingsLoggingEnabled = False
            End Try

        End If

        'Initialisation Start
        sub_DebugMessage("----------------------------------------------------------------------------------")
        ' Header line with the title, file version and company taken from resources.
        sub_DebugMessage(String.Concat(My.Resources.App_Title, " ", fvi_AppVersion.FileVersion, " - ", My.Resources.App_Company))
        sub_DebugMessage("Start Time: " & dtm_AppStartTime)

        ' Uses the default instance of frm_Main, so this sub sets text on the form the application
        ' later shows.
        frm_Main.Text = My.Resources.App_Title & " " & fvi_AppVersion.FileVersion
        frm_Main.lbl_SubHeader.Text = str_SettingsCompanyDisclaimer

        ' Each call with no argument writes an empty line that separates the header from the
        ' machine details.
        sub_DebugMessage()
        sub_DebugMessage("* Debug Info *")
        sub_DebugMessage("Machine Name: " & str_EnvComputerName)
        sub_DebugMessage("Machine Serial: " & str_EnvComputerSerial)
        sub_DebugMessage("OS Architecture: " & str_OSArchitecture)
        sub_DebugMessage("Environment Domain: " & str_EnvDomainName)
        sub_DebugMessage("Environment Username: " & str_EnvDomainUserName)
        sub_DebugMessage("Regional Decimal: " & str_OSLocaleDecimal)
        sub_DebugMessage("Regional Comma: " & str_OSLocaleComma)
        sub_DebugMessage()

    End Sub

#End Region

#Region " Subs - AppShutdown "

    ''' <summary>
    ''' Logs the running time and exit code, releases the log file, then ends the process with
    ''' int_ExitCode. No code after a call to this sub runs.
    ''' </summary>
    Public Sub sub_AppShutdown(ByVal int_ExitCode As Integer)

        sub_DebugMessage("* Application Shutdown *")
        ' TimeSpan seconds rounded to two places; for example, 12.3456 seconds logs as 12.35.
        Dim dbl_RunTime = Math.Round((Now - dtm_AppStartTime).TotalSeconds, 2)
        sub_DebugMessage("Application Running Time: " & dbl_RunTime & " seconds")

        ' The exit code is also shown in a message box when logging is on.
        sub_DebugMessage("Exiting Application with Exit Code: " & int_ExitCode, True)
        ' Writes a blank line to close the session block in the log.
        sub_DebugMessage()

        'Release DebugLogFile
        If bln_SettingsLoggingEnabled = True Then
            ' Closes the file handle only when logging is still active, which matches the check
            ' sub_AppInitialise uses to decide whether to open it.
            obj_LogFile.Close()
            obj_LogFile = Nothing
        End If

        ' Environment.Exit ends the process straight away with this code.
        Environment.Exit(int_ExitCode)

    End Sub

#End Region

#Region " Subs - EncryptFile "

    ''' <summary>
    ''' Encrypts a whole file with the shared provider and key. The result is written next to the
    ''' original, with the extension replaced by .ECF, and the original is then deleted. Any failure
    ''' is logged and the original is kept.
    ''' </summary>
    Public Sub sub_EncryptFile(ByVal str_FileToEncrypt As String)

        Try
            Dim IOFile As New IO.FileStream(str_FileToEncrypt, IO.FileMode.Open, IO.FileAccess.Read)
            Dim FileReader As New IO.BinaryReader(IOFile)
            Dim SymmetricData As Encryption.Data
            ' The whole stream is passed to the encryptor, and the reader is closed only after the
            ' encrypted data has been returned.
            SymmetricData = enc_SymmetricType.Encrypt(FileReader.BaseStream, enc_Key)
            FileReader.Close()

            ' Strips everything from the last "." onward, so "C:\data\list.xml" becomes
            ' "C:\data\list.ECF". A path with no "." makes Remove(-1) throw, which the handler
            ' logs.
            Dim IOFileEncrypted As New IO.StreamWriter(str_FileToEncrypt.Remove(str_FileToEncrypt.LastIndexOf(".")) & ".ECF")
            Dim FileWriter As New IO.BinaryWriter(IOFileEncrypted.BaseStream)
            FileWriter.Write(SymmetricData.Bytes)
            FileWriter.Close()

            ' The delete runs only after the encrypted copy has been written and closed, so an
            ' earlier exception leaves the original file in place.
            My.Computer.FileSystem.DeleteFile(str_FileToEncrypt)
        Catch ex As Exception
            sub_DebugMessage("ERROR: Unable to Encrypt File: " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Function - DecryptFile "

    ''' <summary>
    ''' Decrypts a file into text and returns a reader over it, starting at the first "&lt;" so the
    ''' result can be loaded as XML. Returns Nothing on any failure, and callers must handle that.
    ''' </summary>
    Public Function func_DecryptFile(ByVal str_FileToDecrypt As String) As IO.TextReader

        Try
            'Decrypt file
            Dim SymmetricData As Encryption.Data
            Using IOFile As New IO.FileStream(str_FileToDecrypt, IO.FileMode.Open, IO.FileAccess.Read)
                Dim FileReader As New IO.BinaryReader(IOFile)
                SymmetricData = enc_SymmetricType.Decrypt(FileReader.BaseStream, enc_Key)
                FileReader.Close()
            End Using

            ' Drops everything before the first "<", trims the rest and re-encodes it as UTF-8 in
            ' memory. If the text has no "<", IndexOf returns -1 and Remove throws, which leads to
            ' the Nothing return.
            Dim MemStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(SymmetricData.Text.Remove(0, SymmetricData.Text.IndexOf("<")).Trim))
            Return New System.IO.StreamReader(MemStream)
        Catch ex As Exception
            sub_DebugMessage("ERROR: Unable to Decrypt File: " & ex.Message)
            ' The error is logged, and Nothing tells the caller that no reader is available.
            Return Nothing
        End Try

    End Function

#End Region

#End Region

#Region " Start Functions "

#Region " Functions - MemberOfADGroup "

    ''' <summary>
    ''' Returns True when str_GroupName matches, ignoring case, the Name attribute of a top-level
    ''' element in the encrypted cached group file. Returns False only when the file was read and
    ''' nothing matched. Any failure returns True, so the caller treats the user as a member.
    ''' </summary>
    Function func_MemberOfADGroup(ByVal str_GroupName As String)

        Try
            Dim xml_DomainGroups As XElement
            ' The file path is the app folder plus resource values for the base name and the
            ' encrypted extension.
            If My.Computer.FileSystem.FileExists(IO.Path.Combine(str_AppFolder, My.Resources.Resource_DomainGroupsFile & "." & My.Resources.Resource_ExtensionEncrypted)) = True Then
                Dim textreader_DomainGroups As IO.TextReader = func_DecryptFile(IO.Path.Combine(str_AppFolder, My.Resources.Resource_DomainGroupsFile & "." & My.Resources.Resource_ExtensionEncrypted))
                ' If func_DecryptFile returned Nothing, this load fails and control passes to the
                ' catch, which returns True.
                xml_DomainGroups = XElement.Load(textreader_DomainGroups)
            Else
                Throw New Exception("Unable to find Cached Domain Groups file")
            End If

            ' Only direct child elements of the root are checked; nested elements are ignored.
            For Each xml_Node As XElement In xml_DomainGroups.Elements
                ' Elements without a Name attribute are skipped rather than compared.
                If xml_Node.Attribute("Name") IsNot Nothing Then
                    Dim str_GroupDisplayName As String = CStr(xml_Node.Attribute("Name"))
                    ' ToUpper on both sides makes "Domain Users" match "DOMAIN USERS".
                    If str_GroupDisplayName.ToUpper = str_GroupName.ToUpper Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            sub_DebugMessage(vbTab & "CompareApps: Unable to read the Cached Domain Groups: " & ex.Message.Trim)
            sub_DebugMessage(vbTab & "CompareApps: WARNING: In order to prevent unwanted removals, Automatic Group Exclusion will apply")
            ' A failure counts as membership, so group-based exclusion still protects applications
            ' when the cache cannot be read.
            Return True
        End Try

        Return False

    End Function

#End Region

#Region " Functions - ReturnSQLDate "

    ''' <summary>
    ''' Joins the date and time parts with no zero padding, so a minute of 7 is written as "7", not
    ''' "07". Milliseconds are dropped.
    ''' </summary>
    Public Function func_ReturnSQLDate(ByVal dtm_InputDate As DateTime) As String
        Return dtm_InputDate.Year & "-" & dtm_InputDate.Month & "-" & dtm_InputDate.Day & " " & dtm_InputDate.Hour & ":" & dtm_InputDate.Minute & ":" & dtm_InputDate.Second
    End Function

#End Region

#Region " Functions - GetWMIInformation "

    ''' <summary>
    ''' Returns one property of the first instance of a WMI class on this computer, converted with
    ''' CStr. Returns Nothing when the class has no instances or when the query fails. Errors are
    ''' only logged.
    ''' </summary>
    Public Function func_GetWMIInformation(ByVal str_WMIClass As String, ByVal str_WMIValue As String) As String
        Dim objScope As New System.Management.ManagementScope("\\" & str_EnvComputerName & "\ROOT\CIMV2")

        Try
            ' A connect failure is logged but does not stop the query attempt that follows.
            objScope.Connect()
        Catch ex As Exception
            sub_DebugMessage("ERROR: Unable to connect to WMI: " & ex.Message)
        End Try

        Try
            Dim objQuery As New System.Management.ObjectQuery("SELECT * FROM " & str_WMIClass)
            Dim objWMISearcher As New System.Management.ManagementObjectSearcher(objScope, objQuery)
            Dim objResults As System.Management.ManagementObjectCollection = objWMISearcher.Get

            For Each objItem As System.Management.ManagementObject In objResults
                ' Returns from inside the loop, so only the first object of the collection is
                ' read.
                Return CStr(objItem.Item(str_WMIValue))
            Next

        Catch ex As Exception
            sub_DebugMessage("ERROR: Unable to connect to WMI: " & ex.Message)
        End Try

        ' Reached only when the result set is empty or an exception was caught.
        Return Nothing
    End Function

#End Region

#End Region

End Module

''' <summary>
''' Plain data records. Each one keeps its values in private fields, reads and writes them through
''' properties, and fills them from a constructor.
''' </summary>
Module mdl_Structures

    ''' <summary>
    ''' Details of an application found installed: name, version, whether Windows Installer manages
    ''' it, its GUID and its uninstall command. It is a value type, so assigning it or reading it
    ''' from a collection gives a copy, and changes must be written back.
    ''' </summary>
    Structure struct_InstalledApplication

        Private _str_AppName As String, _str_AppVersion As String, _
        _bln_AppWindowsInstaller As Boolean, _str_AppWindowsInstallerGUID As String, _
        _str_AppUninstallString As String

        Public Property Name As String
            Get
                Return Me._str_AppName
            End Get

            Set(ByVal value As String)
                Me._str_AppName = value
            End Set
        End Property

        Public Property Version As String
            Get
                Return Me._str_AppVersion
            End Get
            Set(ByVal value As String)
                Me._str_AppVersion = value
            End Set
        End Property

        Public Property WindowsInstaller As Boolean
            Get
                Return Me._bln_AppWindowsInstaller
            End Get
            Set(ByVal value As Boolean)
                Me._bln_AppWindowsInstaller = value
            End Set
        End Property

        Public Property WindowsInstallerGUID As String
            Get
                Return Me._str_AppWindowsInstallerGUID
            End Get
            Set(ByVal value As String)
                Me._str_AppWindowsInstallerGUID = value
            End Set
        End Property

        Public Property UninstallString As String
            Get
                Return Me._str_AppUninstallString
            End Get
            Set(ByVal value As String)
                Me._str_AppUninstallString = value
            End Set
        End Property

        ''' <summary>
        ''' name is passed ByRef but never reassigned, so the caller's variable stays the same.
        ''' </summary>
        Public Sub New(ByRef name As String, ByVal version As String, ByVal windowsinstaller As Boolean, ByVal windowsinstallerguid As String, ByVal uninstallstring As String)
            Me._str_AppName = name
            Me._str_AppVersion = version
            Me._bln_AppWindowsInstaller = windowsinstaller
            Me._str_AppWindowsInstallerGUID = windowsinstallerguid
            Me._str_AppUninstallString = uninstallstring
        End Sub

    End Structure

    ''' <summary>
    ''' One policy rule: the name to match, whether a partial match is allowed, the policy version
    ''' and reason, user and group exclusions kept as single strings, the uninstall command with its
    ''' supplement flag, and whether to run silently.
    ''' </summary>
    Structure struct_PolicyApplication

        Private _str_AppName As String, _bln_AppNamePartialMatch As Boolean, _
        _str_AppPolicyVersion As String, _str_AppPolicyReason As String, _
        _str_AppExclusionUsers As String, _str_AppExclusionGroups As String, _
        _str_AppUninstallString As String, _bln_AppUninstallStringSupplement As Boolean, _
        _bln_AppSilent As Boolean

        Public Property Name As String
            Get
                Return Me._str_AppName
            End Get
            Set(ByVal value As String)
                Me._str_AppName = value
            End Set
        End Property

        Public Property NamePartialMatch As Boolean
            Get
                Return Me._bln_AppNamePartialMatch
            End Get
            Set(ByVal value As Boolean)
                Me._bln_AppNamePartialMatch = value
            End Set
        End Property

        Public Property PolicyVersion As String
            Get
                Return Me._str_AppPolicyVersion
            End Get
            Set(ByVal value As String)
                Me._str_AppPolicyVersion = value
            End Set
        End Property

        Public Property PolicyReason As String
            Get
                Return Me._str_AppPolicyReason
            End Get
            Set(ByVal value As String)
                Me._str_AppPolicyReason = value
            End Set
        End Property

        Public Property ExclusionUsers As String
            Get
                Return Me._str_AppExclusionUsers
            End Get
            Set(ByVal value As String)
                Me._str_AppExclusionUsers = value
            End Set
        End Property

        Public Property ExclusionGroups As String
            Get
                Return Me._str_AppExclusionGroups
            End Get
            Set(ByVal value As String)
                Me._str_AppExclusionGroups = value
            End Set
        End Property

        Public Property UninstallString As String
            Get
                Return Me._str_AppUninstallString
            End Get
            Set(ByVal value As String)
                Me._str_AppUninstallString = value
            End Set
        End Property

        Public Property UninstallStringSupplement As Boolean
            Get
                Return Me._bln_AppUninstallStringSupplement
            End Get
            Set(ByVal value As Boolean)
                Me._bln_AppUninstallStringSupplement = value
            End Set
        End Property

        Public Property Silent As Boolean
            Get
                Return Me._bln_AppSilent
            End Get
            Set(ByVal value As Boolean)
                Me._bln_AppSilent = value
            End Set
        End Property

        ''' <summary>
        ''' Sets all nine fields in one step. name is ByRef but is only read.
        ''' </summary>
        Public Sub New(ByRef name As String, ByVal partialmatch As Boolean, ByVal version As String, ByVal reason As String, ByVal exclusionusers As String, ByVal exclusiongroups As String, ByVal uninstallstring As String, ByVal uninstallstringsupplement As Boolean, ByVal silent As Boolean)
            Me._str_AppName = name
            Me._bln_AppNamePartialMatch = partialmatch
            Me._str_AppPolicyVersion = version
            Me._str_AppPolicyReason = reason
            Me._str_AppExclusionUsers = exclusionusers
            Me._str_AppExclusionGroups = exclusiongroups
            Me._str_AppUninstallString = uninstallstring
            Me._bln_AppUninstallStringSupplement = uninstallstringsupplement
            Me._bln_AppSilent = silent
        End Sub

    End Structure

    ''' <summary>
    ''' Pairs an installed application with the policy that matched it. It holds both the installed
    ''' version and the policy version, along with the installer details, the uninstall command and
    ''' the silent flag.
    ''' </summary>
    Structure struct_ActionApplication

        Private _str_AppName As String, _bln_AppNamePartialMatch As Boolean, _
        _str_AppVersion As String, _str_AppPolicyVersion As String, _
        _str_AppPolicyReason As String, _bln_AppWindowsInstaller As Boolean, _
        _str_AppWindowsInstallerGUID As String, _str_AppUninstallString As String, _
        _bln_AppSilent As Boolean

        Public Property Name As String
            Get
                Return Me._str_AppName
            End Get
            Set(ByVal value As String)
                Me._str_AppName = value
            End Set
        End Property

        ''' <summary>
        ''' The setter discards its value, so NamePartialMatch can only be set through the
        ''' constructor, and assignments after that are silently ignored.
        ''' </summary>
        Public Property NamePartialMatch As Boolean
            Get
                Return Me._bln_AppNamePartialMatch
            End Get
            Set(ByVal value As Boolean)
                'Partial match should never be modified in this structure
            End Set
        End Property


        Public Property Version As String
            Get
                Return Me._str_AppVersion
            End Get
            Set(ByVal value As String)
                Me._str_AppVersion = value
            End Set
        End Property

        Public Property PolicyVersion As String
            Get
                Return Me._str_AppPolicyVersion
            End Get
            Set(ByVal value As String)
                Me._str_AppPolicyVersion = value
            End Set
        End Property

        Public Property PolicyReason As String
            Get
                Return Me._str_AppPolicyReason
            End Get
            Set(ByVal value As String)
                Me._str_AppPolicyReason = value
            End Set
        End Property

        Public Property WindowsInstaller As Boolean
            Get
                Return Me._bln_AppWindowsInstaller
            End Get
            Set(ByVal value As Boolean)
                Me._bln_AppWindowsInstaller = value
            End Set
        End Property

        Public Property WindowsInstallerGUID As String
            Get
                Return Me._str_AppWindowsInstallerGUID
            End Get
            Set(ByVal value As String)
                Me._str_AppWindowsInstallerGUID = value
            End Set
        End Property

        Public Property UninstallString As String
            Get
                Return Me._str_AppUninstallString
            End Get
            Set(ByVal value As String)
                Me._str_AppUninstallString = value
            End Set
        End Property


        Public Property Silent As Boolean
            Get
                Return Me._bln_AppSilent
            End Get
            Set(ByVal value As Boolean)
                Me._bln_AppSilent = value
            End Set
        End Property


        ''' <summary>
        ''' The only place where the partial-match flag of this record is stored.
        ''' </summary>
        Public Sub New(ByRef name As String, ByVal partialmatch As Boolean, ByVal version As String, ByVal Policyversion As String, ByVal Policyreason As String, ByVal windowsinstaller As Boolean, ByVal windowsinstallerguid As String, ByVal uninstallstring As String, ByVal silent As Boolean)
            Me._str_AppName = name
            Me._bln_AppNamePartialMatch = partialmatch
            Me._str_AppVersion = version
            Me._str_AppPolicyVersion = Policyversion
            Me._str_AppPolicyReason = Policyreason
            Me._bln_AppWindowsInstaller = windowsinstaller
            Me._str_AppWindowsInstallerGUID = windowsinstallerguid
            Me._str_AppUninstallString = uninstallstring
            Me._bln_AppSilent = silent
        End Sub

    End Structure

End Module
