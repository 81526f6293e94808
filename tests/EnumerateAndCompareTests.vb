''' <summary>
''' Checks the two workers that build the list of installed applications from the current user's
''' uninstall registry entries and then match that list against policy entries to pick the ones to
''' action. func_Enumerate and func_Compare each run a worker through sub_RunWorker, which blocks
''' until the worker raises Finished. They then assert that ThreadFailed stayed False before turning
''' the worker's ArrayList result into a typed list. func_Installed and func_Policy fill in
''' defaults, so each test states only names, versions and the switches it is about. Enumeration
''' tests write real registry keys and delete them in Finally, so a failed assertion leaves nothing
''' behind for later tests.
''' </summary>
Public Class EnumerateAndCompareTests

    Private Function func_Enumerate() As List(Of struct_InstalledApplication)
        Dim obj_Enumerate As New cls_EnumerateApps
        sub_RunWorker(obj_Enumerate)
        Assert.False(obj_Enumerate.ThreadFailed)
        ' Cast throws on any element that is not a struct_InstalledApplication, so a wrong element
        ' type fails the test here rather than at a later assertion.
        Return obj_Enumerate.Applications.Cast(Of struct_InstalledApplication).ToList()
    End Function

    Private Function func_Compare(ByVal arr_Installed As struct_InstalledApplication(), ByVal arr_Policy As struct_PolicyApplication()) As List(Of struct_ActionApplication)
        ' The worker takes untyped ArrayLists, so the arrays are copied element by element, in
        ' order, into new ones.
        Dim obj_Compare As New cls_CompareApps(New ArrayList(arr_Installed), New ArrayList(arr_Policy))
        sub_RunWorker(obj_Compare)
        Assert.False(obj_Compare.ThreadFailed)
        Return obj_Compare.ActionApplications.Cast(Of struct_ActionApplication).ToList()
    End Function

    ''' <summary>
    ''' The default uninstall string is what the comparison tests expect to see carried into an
    ''' action or extended by a policy supplement.
    ''' </summary>
    Private Function func_Installed(ByVal str_Name As String, ByVal str_Version As String, Optional ByVal str_Uninstall As String = "/opt/app/uninstall /S") As struct_InstalledApplication
        ' The third and fourth arguments are the Windows Installer flag and GUID, as the installer
        ' case in PolicyUninstallStringReplacesOrSupplementsTheRegistryOne shows; here they are
        ' always False and Nothing.
        Return New struct_InstalledApplication(str_Name, str_Version, False, Nothing, str_Uninstall)
    End Function

    Private Function func_Policy(ByVal str_Name As String, ByVal str_Version As String, Optional ByVal bln_Partial As Boolean = False) As struct_PolicyApplication
        ' A Nothing version is how these tests describe an entry banned at any version; the other
        ' arguments stay empty or False, and tests that need an uninstall string or exclusions set
        ' them on the returned structure.
        Return New struct_PolicyApplication(str_Name, bln_Partial, str_Version, "Reason", Nothing, Nothing, Nothing, False, False)
    End Function

    <Fact>
    Public Sub EnumerationFindsACurrentUserUninstallEntry()
        ' The entry goes under the current user's hive, so the test passes only if enumeration
        ' reads that hive.
        sub_AddUninstallEntry("TestEnumTool", "Test Enum Tool", "3.2.1", "/opt/enum/uninstall /S")
        Try
            ' Single throws on zero matches and on several, so this also checks that the entry is
            ' listed exactly once.
            Dim app_Found = func_Enumerate().Single(Function(a) a.Name = "Test Enum Tool")
            Assert.Equal("3.2.1", app_Found.Version)
            Assert.Equal("/opt/enum/uninstall /S", app_Found.UninstallString)
            ' The uninstall string does not call MsiExec, so the entry must not be flagged as an
            ' installer entry.
            Assert.False(app_Found.WindowsInstaller)
        Finally
            sub_RemoveUninstallEntries("TestEnumTool")
        End Try
    End Sub

    <Fact>
    Public Sub EnumerationFlagsInstallerEntriesAndSkipsIncompleteAndRepeatedOnes()
        ' A braced key name with an MsiExec uninstall string is expected to come back flagged,
        ' with the key as its GUID and no uninstall string.
        sub_AddUninstallEntry("{TEST-0001}", "Test Msi Tool", "1.0", "MsiExec.exe /X{TEST-0001}")
        ' Passing Nothing writes no UNINSTALLSTRING value, and an entry without one is expected to
        ' be left out entirely.
        sub_AddUninstallEntry("TestNoUninstall", "Test No Uninstall", "1.0", Nothing)
        ' The two display names differ only in case, and the check below expects one of them to
        ' survive, so repeats are found ignoring case.
        sub_AddUninstallEntry("TestRepeatA", "Test Repeated", "1.0", "/opt/a /S")
        sub_AddUninstallEntry("TestRepeatB", "TEST REPEATED", "2.0", "/opt/b /S")
        Try
            Dim arr_Apps = func_Enumerate()
            Dim app_Msi = arr_Apps.Single(Function(a) a.Name = "Test Msi Tool")
            Assert.True(app_Msi.WindowsInstaller)
            Assert.Equal("{TEST-0001}", app_Msi.WindowsInstallerGUID, ignoreCase:=True)
            Assert.Null(app_Msi.UninstallString)
            Assert.DoesNotContain(arr_Apps, Function(a) a.Name = "Test No Uninstall")
            Assert.Single(arr_Apps, Function(a) a.Name.ToUpper = "TEST REPEATED")
        Finally
            ' sub_RemoveUninstallEntries calls DeleteSubKeyTree with throwOnMissingSubKey False,
            ' so cleanup still runs for a key that was never created.
            sub_RemoveUninstallEntries("{TEST-0001}", "TestNoUninstall", "TestRepeatA", "TestRepeatB")
        End Try
    End Sub

    <Fact>
    Public Sub ComparisonListsBannedAndOlderAndLeavesNewerAndUpdates()
        ' Expected results: Banned Tool has no policy version, so it is listed at 9.9. Old Viewer
        ' gives 1 = 1, then 4 < 5, so it is listed. New Viewer at 3.0 is above 2.0 and is left
        ' out. The security update is left out even though a policy entry names it exactly.
        Dim arr_Actions = func_Compare({func_Installed("Banned Tool", "9.9"), func_Installed("Old Viewer", "1.4.2"),
                                        func_Installed("New Viewer", "3.0"), func_Installed("Security Update for Banned Tool (KB123456)", "1.0")},
                                       {func_Policy("Banned Tool", Nothing), func_Policy("Old Viewer", "1.5"), func_Policy("New Viewer", "2.0"),
                                        func_Policy("Security Update for Banned Tool (KB123456)", Nothing)})

        ' Assert.Equal on the sequences checks both the names and their order.
        Assert.Equal({"Banned Tool", "Old Viewer"}, arr_Actions.Select(Function(a) a.Name))
        Assert.Null(arr_Actions(0).PolicyVersion)
        Assert.Equal("1.4.2", arr_Actions(1).Version)
        Assert.Equal("1.5", arr_Actions(1).PolicyVersion)
        ' The policy sets no uninstall string, so the action keeps the installed entry's default
        ' one.
        Assert.Equal("/opt/app/uninstall /S", arr_Actions(1).UninstallString)
    End Sub

    <Fact>
    Public Sub VersionsCompareSegmentBySegment()
        ' Expected results: A gives 10 = 10, then 2 < 3, so it is listed. B gives 2 > 1 and is
        ' left out. C's underscores split like dots, so 4,1,2 < 4,1,3 and it is listed. D's
        ' letters do not make 2.5 count as older. E has no version and is listed. F's missing
        ' second segment counts as 0 < 5, so it is listed.
        Dim arr_Actions = func_Compare({func_Installed("A", "10.2.1"), func_Installed("B", "2.0"), func_Installed("C", "4_1_2"),
                                        func_Installed("D", "v2.5b"), func_Installed("E", Nothing), func_Installed("F", "2")},
                                       {func_Policy("A", "10.3"), func_Policy("B", "1.5"), func_Policy("C", "4.1.3"),
                                        func_Policy("D", "2.5"), func_Policy("E", "1.0"), func_Policy("F", "2.5")})

        Assert.Equal({"A", "C", "E", "F"}, arr_Actions.Select(Function(a) a.Name))
    End Sub

    <Fact>
    Public Sub EmptyInstalledVersionSegmentsCountAsZero()
        ' "beta" has no digits, so its segment counts as 0, and 0 < 1 lists it. For Later, 1 < 2.
        Dim arr_Actions = func_Compare({func_Installed("Beta", "beta"), func_Installed("Later", "1.0")},
                                       {func_Policy("Beta", "1.0"), func_Policy("Later", "2.0")})

        Assert.Equal({"Beta", "Later"}, arr_Actions.Select(Function(a) a.Name))
    End Sub

    <Fact>
    Public Sub PartialNamesMatchInsideInstalledNamesAndExactNamesIgnoreCase()
        ' The partial "reader" matches inside "PDF Reader 11" ignoring case, but the exact
        ' "Reader" does not match it. The exact "pdf editor" matches "PDF EDITOR" because exact
        ' names ignore case. Each installed entry is expected once.
        Dim arr_Actions = func_Compare({func_Installed("PDF Reader 11", "11.0"), func_Installed("PDF EDITOR", "1.0")},
                                       {func_Policy("reader", Nothing, True), func_Policy("Reader", Nothing), func_Policy("pdf editor", Nothing)})

        Assert.Equal({"PDF Reader 11", "PDF EDITOR"}, arr_Actions.Select(Function(a) a.Name))
    End Sub

    <Fact>
    Public Sub PolicyUninstallStringReplacesOrSupplementsTheRegistryOne()
        Dim pol_Replace = func_Policy("Replaced", Nothing)
        pol_Replace.UninstallString = "/opt/other/remove /quiet"
        Dim pol_Supplement = func_Policy("Supplemented", Nothing)
        pol_Supplement.UninstallString = "/quiet"
        pol_Supplement.UninstallStringSupplement = True
        Dim pol_Installer = func_Policy("Installer", Nothing)
        pol_Installer.UninstallString = "/quiet"

        Dim arr_Actions = func_Compare({func_Installed("Replaced", "1"), func_Installed("Supplemented", "1"),
                                        New struct_InstalledApplication("Installer", "1", True, "{GUID-1}", Nothing)},
                                       {pol_Replace, pol_Supplement, pol_Installer})

        ' Replaced takes the policy string whole. Supplemented appends with a space:
        ' "/opt/app/uninstall /S" becomes "/opt/app/uninstall /S /quiet". The installer entry
        ' keeps Nothing even though its policy sets "/quiet".
        Assert.Equal({"/opt/other/remove /quiet", "/opt/app/uninstall /S /quiet", Nothing}, arr_Actions.Select(Function(a) a.UninstallString))
        Assert.True(arr_Actions(2).WindowsInstaller)
        Assert.Equal("{GUID-1}", arr_Actions(2).WindowsInstallerGUID)
    End Sub

    <Fact>
    Public Sub ExcludedUserIsSkippedAndUnreadableGroupCacheCountsAsMembership()
        ' With the domain group cache file deleted, Group Tool is expected to be skipped, so an
        ' unreadable cache counts as membership in any excluded group.
        File.Delete(Path.Combine(str_AppFolder, My.Resources.Resource_DomainGroupsFile & ".ECF"))
        ' App.exe takes the name from the Windows principal that the application framework sets.
        str_EnvDomainUserName = Environment.UserName
        Dim pol_User = func_Policy("User Tool", Nothing)
        ' The exclusion list is split on semicolons, and the current name is upper-cased, so user
        ' matching must ignore case.
        pol_User.ExclusionUsers = "someone;" & str_EnvDomainUserName.ToUpper
        Dim pol_Group = func_Policy("Group Tool", Nothing)
        pol_Group.ExclusionGroups = "Any Group"

        Dim arr_Actions = func_Compare({func_Installed("User Tool", "1"), func_Installed("Group Tool", "1"), func_Installed("Other Tool", "1")},
                                       {pol_User, pol_Group, func_Policy("Other Tool", Nothing)})

        Assert.Equal({"Other Tool"}, arr_Actions.Select(Function(a) a.Name))
    End Sub

End Class
