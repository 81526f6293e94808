''' <summary>
''' Starts the directory stand-in (stubs/directory) with two groups for the user the tests run as.
''' </summary>
Public Class DirectoryFixture

    ''' <summary>
    ''' xUnit builds this once for DirectoryTests and shares it across its tests; a non-zero exit
    ''' from the start script fails construction, so every test in the class fails.
    ''' </summary>
    Public Sub New()
        Dim str_Groups As String = Path.Combine(str_AppFolder, "TestGroups.txt")
        ' These two names are the groups the tests expect to find cached for the current user.
        File.WriteAllLines(str_Groups, {"Test Developers", "Finance Users"})
        ' Climbs four directories from str_AppFolder to reach the stubs folder.
        Dim str_Script As String = Path.GetFullPath(Path.Combine(str_AppFolder, "..", "..", "..", "..", "stubs", "directory", "start"))
        ' Each path is wrapped in double quotes so spaces survive the bash command line.
        Using prc_Start As Process = Process.Start(New ProcessStartInfo("bash", """" & str_Script & """ """ & str_Groups & """") With {.UseShellExecute = False})
            prc_Start.WaitForExit()
            Assert.Equal(0, prc_Start.ExitCode)
        End Using
    End Sub

End Class

Public Class DirectoryTests
    Implements IClassFixture(Of DirectoryFixture)

    Private ReadOnly str_CacheFile As String = Path.Combine(str_AppFolder, My.Resources.Resource_DomainGroupsFile & ".ECF")

    ''' <summary>
    ''' Taking the fixture makes xUnit start the directory before any test in the class runs.
    ''' </summary>
    Public Sub New(ByVal fix_Directory As DirectoryFixture)
        ' App.exe takes the name from the Windows principal that the application framework sets.
        str_EnvDomainUserName = Environment.UserName
    End Sub

    Private Function func_CacheGroups() As cls_CacheDomainGroups
        ' Deleting the cache first makes each test build it afresh instead of reading one that an
        ' earlier test left.
        File.Delete(str_CacheFile)
        Dim obj_Cache As New cls_CacheDomainGroups
        sub_RunWorker(obj_Cache)
        Assert.False(obj_Cache.ThreadFailed)
        Return obj_Cache
    End Function

    <Fact>
    Public Sub CacheHoldsExactlyTheUsersGroupNamesEncrypted()
        Dim obj_Cache = func_CacheGroups()

        ' Sorting descending puts "Test Developers" before "Finance Users", which matches the
        ' expected order whatever order the cache returns.
        Assert.Equal({"Test Developers", "Finance Users"}, obj_Cache.CachedDomainGroups.Cast(Of String)().OrderByDescending(Function(g) g))
        ' No plain XML copy may be left beside the encrypted cache, and the group names must not
        ' appear in its text.
        Assert.False(File.Exists(Path.ChangeExtension(str_CacheFile, "xml")))
        Assert.DoesNotContain("Finance Users", File.ReadAllText(str_CacheFile))
        Dim xml_Cache As XElement = XElement.Load(func_DecryptFile(str_CacheFile))
        Assert.Equal({"Test Developers", "Finance Users"}, xml_Cache.Elements("Group").Select(Function(g) g.@Name).OrderByDescending(Function(g) g))
    End Sub

    <Fact>
    Public Sub MembershipIsReadFromTheCacheWithoutRegardToCase()
        func_CacheGroups()

        Assert.True(func_MemberOfADGroup("test DEVELOPERS"))
        Assert.False(func_MemberOfADGroup("Other Group"))
    End Sub

    <Fact>
    Public Sub ComparisonSkipsEntriesExcludedByACachedGroup()
        func_CacheGroups()
        ' ExclusionGroups holds names separated by semicolons; only the first entry lists Finance
        ' Users, which the cache holds, so only Reported Tool is expected.
        Dim arr_Policy As New ArrayList From {New struct_PolicyApplication("Excluded Tool", False, Nothing, "Reason", Nothing, "Other Group;Finance Users", Nothing, False, False),
                                              New struct_PolicyApplication("Reported Tool", False, Nothing, "Reason", Nothing, "Other Group", Nothing, False, False)}
        Dim arr_Installed As New ArrayList From {New struct_InstalledApplication("Excluded Tool", "1", False, Nothing, "/opt/x /S"),
                                                 New struct_InstalledApplication("Reported Tool", "1", False, Nothing, "/opt/y /S")}
        Dim obj_Compare As New cls_CompareApps(arr_Installed, arr_Policy)

        sub_RunWorker(obj_Compare)

        Assert.Equal({"Reported Tool"}, obj_Compare.ActionApplications.Cast(Of struct_ActionApplication).Select(Function(a) a.Name))
    End Sub

    <Fact>
    Public Sub DefaultRunCachesGroupsAndReportsOnlyEntriesNotExcludedByThem()
        ' Removed so that the run itself must create the cache that is checked after it.
        File.Delete(str_CacheFile)
        sub_AddUninstallEntry("TestExcludedTool", "Test Excluded Tool", "1.0", "/opt/excluded /S")
        sub_AddUninstallEntry("TestReportedTool", "Test Reported Tool", "1.0", "/opt/reported /S")
        sub_WritePolicy(<Policy>
                            <Application Name="Test Excluded Tool" PolicyReason="Not Permitted" ExclusionGroups="Test Developers"/>
                            <Application Name="Test Reported Tool" PolicyReason="Not Permitted" ExclusionGroups="Other Group"/>
                        </Policy>)
        Dim str_Output As String = Nothing
        Try
            ' Runs with no arguments and expects exit code 0; the Finally removes both uninstall
            ' entries even when this fails.
            Assert.Equal(0, func_RunApp("", str_Output))
        Finally
            sub_RemoveUninstallEntries("TestExcludedTool", "TestReportedTool")
        End Try

        Assert.True(File.Exists(str_CacheFile))
        Assert.Contains("Group Exclusion (Test Developers) for Application: Test Excluded Tool", str_Output)
        Assert.DoesNotContain("Installed: Test Excluded Tool", str_Output)
        Assert.Contains("Application Name Match. Installed: Test Reported Tool", str_Output)
    End Sub

End Class
