Imports System.Threading
Imports System.IO

''' <summary>
''' Reads the encrypted policy beside the application on a background thread. It keeps one
''' struct_PolicyApplication per Application element in Applications and sets the SQL logging
''' globals from the SQLLogging element.
''' </summary>
Public Class cls_ReadPolicy

    ''' <summary>
    ''' SpinDown only drops this reference; it does not stop or join the thread.
    ''' </summary>
    Private _thread As Thread
    ''' <summary>
    ''' Set True only in _Start's Catch and never reset, so a failure stays reported for later runs
    ''' on this instance.
    ''' </summary>
    Private _bln_ThreadFailed As New Boolean
    ''' <summary>
    ''' False from SpinUp until SpinDown's Finally sets it True, so it marks the caller's spin-down,
    ''' not the end of _Start.
    ''' </summary>
    Private _bln_ThreadComplete As New Boolean
    ''' <summary>
    ''' Filled by the worker thread and never cleared, so a second SpinUp adds its entries after
    ''' those of the first read.
    ''' </summary>
    Private _arr_Applications As New ArrayList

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

    ''' <summary>
    ''' The live list the worker fills, not a copy; read it after Finished has been raised.
    ''' </summary>
    Public ReadOnly Property Applications() As ArrayList
        Get
            Return _arr_Applications
        End Get
    End Property

    'Events
    Public Event Finished()

    ''' <summary>
    ''' The thread is a background thread so an unfinished read cannot keep the process alive; if
    ''' starting fails, the error is only logged and Finished is never raised.
    ''' </summary>
    Public Sub SpinUp()

        Try

            _bln_ThreadComplete = False

            Dim tds As New ThreadStart(AddressOf _Start)
            _thread = New Thread(tds)
            _thread.IsBackground = True
            _thread.Start()

            sub_DebugMessage(vbTab & "ReadPolicy: Thread spun up safely", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "ReadPolicy: ERROR: Unable to spin up Thread: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try

    End Sub

    Public Sub SpinDown()

        Try

            _thread = Nothing
            GC.Collect()

            sub_DebugMessage(vbTab & "ReadPolicy: Thread spun down safely", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "ReadPolicy: ERROR: Unable to spin down Thread: " & ex.Message, False, MsgBoxStyle.Information, False)

        Finally
            _bln_ThreadComplete = True
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the worker thread, so Finished handlers run there too; Finished follows success and
    ''' failure alike, and handlers tell them apart by ThreadFailed.
    ''' </summary>
    Private Sub _Start()

        sub_DebugMessage(vbTab & "ReadPolicy: Reading the Compliance Policy...", False, MsgBoxStyle.Information, False)

        Try

            Dim dtm_Start As Date = Now()
            ' Built from str_AppFolder and two resources: the policy name, a dot, then the
            ' encrypted extension.
            Dim str_PolicyFile As String = Path.Combine(str_AppFolder, My.Resources.Resource_PolicyFile & "." & My.Resources.Resource_ExtensionEncrypted)

            If My.Computer.FileSystem.FileExists(str_PolicyFile) = False Then
                Throw New Exception("Unable to find the Policy file: " & str_PolicyFile)
            End If

            ' A policy that does not decrypt gives a Nothing reader, and Load then throws.
            Dim xml_Policy As XElement = XElement.Load(func_DecryptFile(str_PolicyFile))

            ' Only direct Application children of the root are read, and a missing attribute gives
            ' Nothing through CStr. If one element throws, the entries added before it stay in the
            ' list while ThreadFailed is set.
            For Each xml_Node As XElement In xml_Policy.Elements("Application")
                _arr_Applications.Add(New struct_PolicyApplication(CStr(xml_Node.Attribute("Name")),
                                                                    func_ReadBoolean(xml_Node, "NamePartialMatch"),
                                                                    CStr(xml_Node.Attribute("PolicyVersion")),
                                                                    CStr(xml_Node.Attribute("PolicyReason")),
                                                                    CStr(xml_Node.Attribute("ExclusionUsers")),
                                                                    CStr(xml_Node.Attribute("ExclusionGroups")),
                                                                    CStr(xml_Node.Attribute("UninstallString")),
                                                                    func_ReadBoolean(xml_Node, "UninstallStringSupplement"),
                                                                    func_ReadBoolean(xml_Node, "Silent")))
            Next

            ' SQL logging is on only when the policy holds a SQLLogging element.
            Dim xml_SQLLogging As XElement = xml_Policy.Element("SQLLogging")
            ' Without the element, the SQL globals keep the values they already held.
            If xml_SQLLogging IsNot Nothing Then
                str_SQLServer = CStr(xml_SQLLogging.Attribute("SQLServer"))
                str_SQLDatabase = CStr(xml_SQLLogging.Attribute("SQLDatabase"))
                bln_SQLTrustedAuth = func_ReadBoolean(xml_SQLLogging, "SQLTrustedAuth")
                str_SQLUsername = CStr(xml_SQLLogging.Attribute("SQLUsername"))
                str_SQLPassword = CStr(xml_SQLLogging.Attribute("SQLPassword"))
                bln_SQLLogging = True
            End If

            ' For example, a read taking 0.4567 seconds logs 0.46.
            Dim dbl_TimeTaken = System.Math.Round((Now() - dtm_Start).TotalSeconds, 2)
            sub_DebugMessage(vbTab & "ReadPolicy: Read " & _arr_Applications.Count & " Policy Applications successfully (took " & dbl_TimeTaken & " seconds)", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "ReadPolicy: ERROR: Unable to read the Policy. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
            ' Set before the Finally raises Finished, so handlers already see the failure.
            _bln_ThreadFailed = True

        Finally
            RaiseEvent Finished()
        End Try

    End Sub

    ''' <summary>
    ''' A missing attribute reads as False; any other text goes through CBool, e.g. "True" or "1".
    ''' </summary>
    Private Function func_ReadBoolean(ByVal xml_Node As XElement, ByVal str_Attribute As String) As Boolean
        ' AndAlso skips Value when the attribute is missing. Text that CBool cannot read, such as
        ' "yes" or an empty value, throws InvalidCastException and fails the whole read through
        ' _Start's Catch.
        Return xml_Node.Attribute(str_Attribute) IsNot Nothing AndAlso CBool(xml_Node.Attribute(str_Attribute).Value)
    End Function

End Class
