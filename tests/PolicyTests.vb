''' <summary>
''' Checks encrypting files with App.exe's /E: switch, decrypting them with func_DecryptFile, and
''' reading Policy.ECF through cls_ReadPolicy into policy entries and the SQL logging globals.
''' sub_WritePolicy saves an XML literal as Policy.xml beside the application and encrypts it. Each
''' reading test then runs a new cls_ReadPolicy worker and checks ThreadFailed, Applications and the
''' globals. Those globals are shared with every other test, so a test that leaves SQL logging on
''' turns it off before it ends.
''' </summary>
Public Class PolicyTests

    <Fact>
    Public Sub EncryptSwitchWritesAFileThatDecryptsBack()
        Dim str_File As String = Path.Combine(str_AppFolder, "Secret.xml")
        File.WriteAllText(str_File, "<Secret Value=""42"" />")
        Dim str_Output As String = Nothing

        ' The captured output is the assertion message, so a non-zero exit shows what App.exe
        ' printed; that is why this uses Assert.True rather than Assert.Equal.
        Assert.True(0 = func_RunApp("/E:" & str_File, str_Output), str_Output)

        ' /E: is expected to replace the plain file with an .ECF of the same base name, not leave
        ' both.
        Assert.False(File.Exists(str_File))
        ' The first check is that the content is no longer plain; the second is that it decrypts
        ' back to the exact original text.
        Assert.NotEqual("<Secret Value=""42"" />", File.ReadAllText(Path.Combine(str_AppFolder, "Secret.ECF")))
        Assert.Equal("<Secret Value=""42"" />", func_DecryptFile(Path.Combine(str_AppFolder, "Secret.ECF")).ReadToEnd())
    End Sub

    <Fact>
    Public Sub DecryptingWithAnotherKeyOrPlainTextGivesNothing()
        Dim str_File As String = Path.Combine(str_AppFolder, "Other.ECF")
        Using stm_Plain As New MemoryStream(Text.Encoding.UTF8.GetBytes("<Other />"))
            ' The key here differs from the application's own, and decryption is expected to
            ' return Nothing rather than throw.
            File.WriteAllBytes(str_File, enc_SymmetricType.Encrypt(stm_Plain, New Encryption.Data("ANOTHER_KEY")).Bytes)
        End Using
        Assert.Null(func_DecryptFile(str_File))

        ' Plain text under an .ECF name must also give Nothing, which is what the
        ' unreadable-policy test relies on.
        File.WriteAllText(Path.Combine(str_AppFolder, "Plain.ECF"), "<Plain />")
        Assert.Null(func_DecryptFile(Path.Combine(str_AppFolder, "Plain.ECF")))
    End Sub

    <Fact>
    Public Sub EncryptedPolicyIsReadIntoEntriesAndSQLSettings()
        ' The test expects Applications in document order. Attributes left out come back as False
        ' or Nothing, while the partial match, supplement and silent flags parse from "True".
        sub_WritePolicy(<Policy>
                            <SQLLogging SQLServer="localhost,1500" SQLDatabase="Compliance" SQLTrustedAuth="False" SQLUsername="tool" SQLPassword="secret"/>
                            <Application Name="Banned Tool" PolicyReason="Not Permitted" ExclusionUsers="alice;bob" ExclusionGroups="Developers"/>
                            <Application Name="Viewer" NamePartialMatch="True" PolicyVersion="2.5" PolicyReason="Outdated" UninstallString="/S" UninstallStringSupplement="True" Silent="True"/>
                        </Policy>)
        Dim obj_ReadPolicy As New cls_ReadPolicy

        sub_RunWorker(obj_ReadPolicy)

        Assert.False(obj_ReadPolicy.ThreadFailed)
        Assert.Equal(2, obj_ReadPolicy.Applications.Count)
        Dim app_Banned As struct_PolicyApplication = obj_ReadPolicy.Applications(0)
        Assert.Equal("Banned Tool", app_Banned.Name)
        Assert.False(app_Banned.NamePartialMatch)
        Assert.Null(app_Banned.PolicyVersion)
        Assert.Equal("alice;bob", app_Banned.ExclusionUsers)
        Assert.Equal("Developers", app_Banned.ExclusionGroups)
        Dim app_Viewer As struct_PolicyApplication = obj_ReadPolicy.Applications(1)
        Assert.True(app_Viewer.NamePartialMatch And app_Viewer.UninstallStringSupplement And app_Viewer.Silent)
        Assert.Equal("2.5", app_Viewer.PolicyVersion)
        Assert.Equal("Outdated", app_Viewer.PolicyReason)
        Assert.Equal("/S", app_Viewer.UninstallString)
        Assert.True(bln_SQLLogging)
        Assert.Equal({"localhost,1500", "Compliance", "tool", "secret"}, {str_SQLServer, str_SQLDatabase, str_SQLUsername, str_SQLPassword})
        Assert.False(bln_SQLTrustedAuth)
        ' bln_SQLLogging is a shared global, so it is turned off again to keep later tests from
        ' logging to a server that is not there.
        bln_SQLLogging = False
    End Sub

    <Fact>
    Public Sub PolicyWithoutSQLLoggingElementLeavesLoggingOff()
        sub_WritePolicy(<Policy><Application Name="Tool"/></Policy>)
        Dim obj_ReadPolicy As New cls_ReadPolicy

        sub_RunWorker(obj_ReadPolicy)

        Assert.Equal(1, obj_ReadPolicy.Applications.Count)
        ' With no SQLLogging element the flag stays False, provided no earlier test left it on.
        Assert.False(bln_SQLLogging)
    End Sub

    <Fact>
    Public Sub MissingOrUnreadablePolicyLeavesNoEntriesAndFails()
        File.Delete(Path.Combine(str_AppFolder, "Policy.ECF"))
        Dim obj_Missing As New cls_ReadPolicy
        sub_RunWorker(obj_Missing)
        ' A missing policy file must fail the worker and leave an empty list, not Nothing.
        Assert.True(obj_Missing.ThreadFailed)
        Assert.Empty(obj_Missing.Applications)

        ' This is plain XML under the encrypted name, so decryption gives Nothing and reading
        ' fails the same way as a missing file.
        File.WriteAllText(Path.Combine(str_AppFolder, "Policy.ECF"), "<Policy><Application Name=""Tool""/></Policy>")
        Dim obj_Unreadable As New cls_ReadPolicy
        sub_RunWorker(obj_Unreadable)
        Assert.True(obj_Unreadable.ThreadFailed)
        Assert.Empty(obj_Unreadable.Applications)
        ' func_DecryptFile leaves the file open when decryption fails; let it close before Policy.ECF is
        ' written again.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    <Fact>
    Public Sub DefaultRunWithNothingMatchingExitsZero()
        sub_WritePolicy(<Policy><Application Name="No Such Application Anywhere"/></Policy>)
        Dim str_Output As String = Nothing

        ' An empty argument string is the default run, which must exit 0 when no installed entry
        ' matches.
        Assert.Equal(0, func_RunApp("", str_Output))

        Assert.Contains("ReadPolicy: Read 1 Policy Applications", str_Output)
        Assert.Contains("Nothing to Action!", str_Output)
    End Sub

End Class
