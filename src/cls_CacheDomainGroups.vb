' Reads the current user's Active Directory group memberships on a background thread and saves
' them as an XML file that is then encrypted. In the first phase, an LDAP query fills
' _arr_CachedDomainGroups with short group names. In the second phase, the list is written as
' CachedDomainGroups/Group elements and the file is passed to sub_EncryptFile. If the network is
' unavailable or the query fails, the run ends without writing the file, while an error during
' saving sets ThreadFailed. Finished is raised on the worker thread whichever phase ends the run.
Imports System.Threading
Imports System.Xml.Linq
Imports System.IO

Public Class cls_CacheDomainGroups

    Private _thread As Thread
    Private _bln_ThreadFailed As New Boolean
    Private _bln_ThreadComplete As New Boolean
    Private _arr_CachedDomainGroups As New ArrayList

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
    ''' Returns the live list that the worker fills, so it should be read after Finished is raised.
    ''' </summary>
    Public ReadOnly Property CachedDomainGroups() As ArrayList
        Get
            Return _arr_CachedDomainGroups
        End Get
    End Property

    'Events
    Public Event Finished()

    Public Sub SpinUp()

        Try

            ' ThreadComplete is set to True only by SpinDown, never by the worker.
            _bln_ThreadComplete = False
            ' A new run starts with no failure and no groups.
            _bln_ThreadFailed = False
            ' Clearing the list here stops a repeated SpinUp from appending to the previous run's
            ' groups.
            _arr_CachedDomainGroups.Clear()

            Dim tds As New ThreadStart(AddressOf _Start)
            _thread = New Thread(tds)
            _thread.IsBackground = True
            _thread.Start()

            sub_DebugMessage(vbTab & "CacheDomainGroups: Thread spun up safely", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "CacheDomainGroups: ERROR: Unable to spin up Thread: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try

    End Sub

    Public Sub SpinDown()

        Try

            _thread = Nothing
            GC.Collect()

            sub_DebugMessage(vbTab & "CacheDomainGroups: Thread spun down safely", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "CacheDomainGroups: ERROR: Unable to spin down Thread: " & ex.Message, False, MsgBoxStyle.Information, False)

        Finally
            ' Marks the object complete even when spin down logs an error.
            _bln_ThreadComplete = True
        End Try

    End Sub

    Private Sub _Start()

        sub_DebugMessage(vbTab & "CacheDomainGroups: Connecting to Domain and Caching Groups...", False, MsgBoxStyle.Information, False)

        Try

            If My.Computer.Network.IsAvailable = False Then
                sub_DebugMessage(vbTab & "CacheDomainGroups: No Network Connection Available", False, MsgBoxStyle.Information, False)
                RaiseEvent Finished()
                Exit Sub
            End If

            Dim dtm_Start As Date = Now()

            ' Binds to the domain named by str_EnvDomainName; Using disposes both the entry and
            ' the searcher.
            Using de_ADEntry As New System.DirectoryServices.DirectoryEntry("LDAP://" & str_EnvDomainName),
                  de_ADSearcher As New System.DirectoryServices.DirectorySearcher(de_ADEntry)
                Dim obj_Result As Object

                Monitor.Enter(de_ADEntry)

                ' Matches the user by sAMAccountName and loads only the MemberOf attribute.
                de_ADSearcher.Filter = ("sAMAccountName=" & str_EnvDomainUserName)
                de_ADSearcher.PropertiesToLoad.Add("MemberOf")

                obj_Result = de_ADSearcher.FindOne()

                Dim str_Group As String

                ' MemberOf values are distinguished names. For example,
                ' CN=Sales,OU=Groups,DC=example,DC=com becomes Sales, because the text is cut at
                ' the first comma and then every "CN=" is removed.
                For Each str_Group In obj_Result.Properties("MemberOf")

                    'Strip out CN= and characters after the first comma
                    str_Group = str_Group.Substring(0, str_Group.IndexOf(","))
                    str_Group = str_Group.Replace("CN=", "")

                    _arr_CachedDomainGroups.Add(str_Group)
                Next

                Monitor.Exit(de_ADEntry)
            End Using

            Dim dbl_TimeTaken = System.Math.Round((Now() - dtm_Start).TotalSeconds, 2)
            sub_DebugMessage(vbTab & "CacheDomainGroups: Reading Active Directory was successful (took " & dbl_TimeTaken & " seconds)", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "CacheDomainGroups: An error occurred while connecting to Active Directory: " & ex.Message.Trim, False, MsgBoxStyle.Information, False)
            RaiseEvent Finished()
            Exit Sub

        End Try

        ' This phase runs only after the query succeeded; an empty group list still writes an
        ' empty root element.
        Try

            Dim dtm_Start As Date = Now()

            Dim xnd_CachedDomainGroups As New XElement("CachedDomainGroups")

            Monitor.Enter(xnd_CachedDomainGroups)

            For Each Group As String In _arr_CachedDomainGroups
                Dim xnd_Group As New XElement("Group")
                xnd_Group.SetAttributeValue("Name", Group)
                xnd_CachedDomainGroups.Add(xnd_Group)
            Next

            ' The unencrypted file is written first, and the same path is then handed to
            ' sub_EncryptFile.
            xnd_CachedDomainGroups.Save(Path.Combine(str_AppFolder, My.Resources.Resource_DomainGroupsFile & "." & My.Resources.Resource_ExtensionUnencrypted))

            'Encrypt it
            sub_EncryptFile(Path.Combine(str_AppFolder, My.Resources.Resource_DomainGroupsFile & "." & My.Resources.Resource_ExtensionUnencrypted))

            Monitor.Exit(xnd_CachedDomainGroups)

            Dim dbl_TimeTaken = System.Math.Round((Now() - dtm_Start).TotalSeconds, 2)
            sub_DebugMessage(vbTab & "CacheDomainGroups: Saving the Domain Groups cache was successful (took " & dbl_TimeTaken & " seconds)", False, MsgBoxStyle.Information, False)

        Catch ex As Exception
            sub_DebugMessage(vbTab & "CacheDomainGroups: ERROR: Unable to save the Domain Groups to the cache. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
            ' Only save failures set ThreadFailed; failures in reading Active Directory leave it
            ' False.
            _bln_ThreadFailed = True

        Finally
            RaiseEvent Finished()
        End Try

    End Sub

End Class
