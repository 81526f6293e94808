Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

''' <summary>
''' Starts the SQL Server stand-in (stubs/SQLServer) on a free port with a new database for the tests
''' of this class.
''' </summary>
Public Class SQLServerFixture
    Implements IDisposable

    ''' <summary>
    ''' The port is chosen once in the constructor and read by SQLTestBase to build str_SQLServer.
    ''' </summary>
    Public ReadOnly int_Port As Integer
    ''' <summary>
    ''' The file is deleted before the server starts, so each fixture begins with an empty database.
    ''' </summary>
    Public ReadOnly str_Database As String = Path.Combine(str_AppFolder, "TestCompliance.db")
    Private ReadOnly prc_Server As Process

    Public Sub New()
        File.Delete(str_Database)
        ' Port 0 makes the OS pick a free loopback port; the listener is stopped again so the
        ' server can bind that port.
        Dim tcp_Free As New TcpListener(IPAddress.Loopback, 0)
        tcp_Free.Start()
        int_Port = CType(tcp_Free.LocalEndpoint, IPEndPoint).Port
        tcp_Free.Stop()
        ' Output is redirected, and BeginOutputReadLine below keeps draining it so the server
        ' never stalls writing to a full pipe.
        prc_Server = Process.Start(New ProcessStartInfo("mono", "SQLServer.exe " & int_Port & " " & str_Database) With {.WorkingDirectory = str_AppFolder, .UseShellExecute = False, .RedirectStandardOutput = True})
        prc_Server.BeginOutputReadLine()
        ' The loop probes up to 100 times, 100 ms apart (about 10 seconds), until a connection
        ' succeeds; after the last try it ends without raising.
        For int_Try As Integer = 1 To 100
            Try
                Using tcp_Probe As New TcpClient("127.0.0.1", int_Port)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Function func_Rows(ByVal str_Query As String) As List(Of Object())
        Dim arr_Rows As New List(Of Object())
        ' The database file is read directly through SQLite rather than through the server.
        Using sql_Database As New SqliteConnection("Data Source=" & str_Database), sql_Command As New SqliteCommand(str_Query, sql_Database)
            sql_Database.Open()
            Using sql_Reader = sql_Command.ExecuteReader()
                While sql_Reader.Read()
                    ' VB array bounds are upper indexes, so FieldCount - 1 gives exactly
                    ' FieldCount slots.
                    Dim arr_Values(sql_Reader.FieldCount - 1) As Object
                    sql_Reader.GetValues(arr_Values)
                    arr_Rows.Add(arr_Values)
                End While
            End Using
        End Using
        Return arr_Rows
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' WaitForExit after Kill releases the database file before the next fixture deletes it.
        prc_Server.Kill()
        prc_Server.WaitForExit()
    End Sub

End Class

''' <summary>
''' Points the SQL logging globals at the stand-in, under a machine name of each test's own.
''' </summary>
Public MustInherit Class SQLTestBase
    Implements IClassFixture(Of SQLServerFixture), IDisposable

    Protected ReadOnly fix_Server As SQLServerFixture
    ''' <summary>
    ''' Field initializers run before the constructor body, so this captures the machine name before
    ''' it is replaced below, and Dispose restores it.
    ''' </summary>
    Protected ReadOnly str_Machine As String = str_EnvComputerName
    Private ReadOnly dtm_Start As DateTime = dtm_AppStartTime

    Public Sub New(ByVal fix_Server As SQLServerFixture)
        Me.fix_Server = fix_Server
        bln_SQLLogging = True
        ' The "host,port" form is what the policy's SQLServer attribute carries too.
        str_SQLServer = "127.0.0.1," & fix_Server.int_Port
        str_SQLDatabase = "Compliance"
        str_SQLUsername = "tool"
        str_SQLPassword = "secret"
        ' The eight hex characters keep each test's rows apart in the shared database, for example
        ' "TEST-1a2b3c4d".
        str_EnvComputerName = "TEST-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Sub

    ''' <summary>
    ''' xUnit disposes each test's class instance, so every test ends with logging off and
    ''' report-only mode on.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        bln_SQLLogging = False
        bln_ReportOnlyMode = True
        str_EnvComputerName = str_Machine
        dtm_AppStartTime = dtm_Start
    End Sub

    Protected Function func_Reported() As List(Of Object())
        ' Columns are indexed 0 to 5 in this order. The run time is cast to text so it compares as
        ' a string with func_ReturnSQLDate.
        Return fix_Server.func_Rows("SELECT AppName, AppVersion, AppGUID, AppUninstallString, AppStatus, CAST(ComplianceRunTime AS TEXT) FROM AppReporting WHERE MachineName='" & str_EnvComputerName & "' ORDER BY AppName")
    End Function

    Friend Function func_Action(ByVal str_Name As String, ByVal str_Version As String, ByVal str_GUID As String, ByVal str_Uninstall As String) As struct_ActionApplication
        ' A non-Nothing GUID also sets the installer flag, so tests give a GUID only for installer
        ' entries.
        Return New struct_ActionApplication(str_Name, False, str_Version, Nothing, "Reason", str_GUID IsNot Nothing, str_GUID, str_Uninstall, False)
    End Function

End Class

Public Class SQLLoggingTests
    Inherits SQLTestBase

    Public Sub New(ByVal fix_Server As SQLServerFixture)
        MyBase.New(fix_Server)
    End Sub

    <Fact>
    Public Sub InitialReportInsertsTheMachineThenUpdatesItsRunTime()
        SQLLogging.SendInitialReport()
        dtm_AppStartTime = dtm_AppStartTime.AddHours(1)
        ' The second report comes an hour later; one row must remain, carrying the later time.
        SQLLogging.SendInitialReport()

        Dim arr_Rows = fix_Server.func_Rows("SELECT CAST(ComplianceLastRunTime AS TEXT) FROM MachineInformation WHERE MachineName='" & str_EnvComputerName & "'")
        Assert.Single(arr_Rows)
        Assert.Equal(func_ReturnSQLDate(dtm_AppStartTime), CStr(arr_Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ApplicationReportQueuesEachBreachAndReplacesEarlierRowsOnlyWhenReporting()
        ' In report-only mode a new report replaces the machine's earlier rows, so Earlier Tool is
        ' expected to be gone below.
        SQLLogging.SendApplicationReport(New ArrayList({func_Action("Earlier Tool", "1.0", Nothing, "/opt/earlier /S")}))
        SQLLogging.SendApplicationReport(New ArrayList({func_Action("Bare Tool", "", Nothing, Nothing), func_Action("Msi Tool", "2.0", "{GUID-2}", Nothing)}))

        Dim arr_Rows = func_Reported()
        Assert.Equal({"Bare Tool", "Msi Tool"}, arr_Rows.Select(Function(r) CStr(r(0))))
        ' The empty version and the Nothing GUID and uninstall string are stored as NULL, and
        ' every new row starts as Queued.
        Assert.Equal({DBNull.Value, DBNull.Value, DBNull.Value, "Queued"}, arr_Rows(0).Skip(1).Take(4))
        Assert.Equal({"2.0", "{GUID-2}"}, arr_Rows(1).Skip(1).Take(2))

        bln_ReportOnlyMode = False
        ' With report-only mode off, the report adds rows and keeps the earlier ones.
        SQLLogging.SendApplicationReport(New ArrayList({func_Action("Removal Tool", "1.0", Nothing, "/opt/removal /S")}))
        Assert.Equal({"Bare Tool", "Msi Tool", "Removal Tool"}, func_Reported().Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub ApplicationStatusIsSetOnThisRunsRowOnly()
        SQLLogging.SendApplicationReport(New ArrayList({func_Action("Status Tool", "1.0", Nothing, "/opt/status /S")}))
        bln_ReportOnlyMode = False
        ' The hour shift gives the second report its own run time, so two rows for Status Tool
        ' exist.
        dtm_AppStartTime = dtm_AppStartTime.AddHours(1)
        SQLLogging.SendApplicationReport(New ArrayList({func_Action("Status Tool", "1.0", Nothing, "/opt/status /S")}))

        SQLLogging.SendApplicationStatus("Status Tool", "Removed")

        ' The order is by run-time text, so the earlier run's row comes first: it stays Queued,
        ' and only the current run's row becomes Removed.
        Dim arr_Rows = func_Reported().OrderBy(Function(r) CStr(r(5))).ToList()
        Assert.Equal({"Queued", "Removed"}, arr_Rows.Select(Function(r) CStr(r(4))))
        Assert.Equal(func_ReturnSQLDate(dtm_AppStartTime), CStr(arr_Rows(1)(5)))
    End Sub

    <Fact>
    Public Sub NothingIsSentWithLoggingOffAndAnUnreachableServerIsOnlyLogged()
        bln_SQLLogging = False
        SQLLogging.SendInitialReport()
        SQLLogging.SendApplicationReport(New ArrayList({func_Action("Off Tool", "1.0", Nothing, "/opt/off /S")}))
        SQLLogging.SendApplicationStatus("Off Tool", "Removed")
        Assert.Empty(fix_Server.func_Rows("SELECT MachineName FROM MachineInformation WHERE MachineName='" & str_EnvComputerName & "'"))
        Assert.Empty(func_Reported())

        bln_SQLLogging = True
        ' Port 1 refuses connections; the test passes as long as none of the three calls throws.
        str_SQLServer = "127.0.0.1,1"
        SQLLogging.SendInitialReport()
        SQLLogging.SendApplicationReport(New ArrayList({func_Action("Off Tool", "1.0", Nothing, "/opt/off /S")}))
        SQLLogging.SendApplicationStatus("Off Tool", "Removed")
    End Sub

    <Fact>
    Public Sub DefaultRunRecordsTheMachineAndItsBreachAsReportOnly()
        sub_AddUninstallEntry("TestReportTool", "Test Report Tool", "1.0", "/opt/report/uninstall /S")
        sub_WritePolicy(<Policy>
                            <SQLLogging SQLServer=<%= str_SQLServer %> SQLDatabase="Compliance" SQLTrustedAuth="False" SQLUsername="tool" SQLPassword="secret"/>
                            <Application Name="Test Report Tool" PolicyReason="Not Permitted"/>
                        </Policy>)
        Dim str_Output As String = Nothing
        Try
            ' The default run keeps report-only mode, so the entry is recorded but not removed.
            Assert.Equal(0, func_RunApp("", str_Output))
        Finally
            sub_RemoveUninstallEntries("TestReportTool")
        End Try

        str_EnvComputerName = str_Machine
        Assert.Single(fix_Server.func_Rows("SELECT MachineName FROM MachineInformation WHERE MachineName='" & str_Machine & "'"))
        ' The status "Report Only" shows that the breach was recorded without being actioned.
        Assert.Equal({"Test Report Tool|Report Only"}, func_Reported().Select(Function(r) r(0) & "|" & r(4)))
        Assert.Contains("All Actions Complete", str_Output)
    End Sub

End Class
