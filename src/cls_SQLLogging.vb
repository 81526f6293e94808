' Records this machine's compliance runs in a SQL Server database: a per-machine last-run row, one
' row per listed application, and later a status for each application. Each public method builds
' its own connection from shared settings for server, database and authentication. It opens the
' connection, runs its statements through one reused SqlCommand, then closes it. Progress and
' errors go to sub_DebugMessage instead of being thrown. Rows are keyed by machine name, serial
' and the app start time formatted by func_ReturnSQLDate, so SendApplicationStatus only updates
' rows that SendApplicationReport inserted for the same run, user and application name.
Imports System.Data.SqlClient

Public Class cls_SQLLogging

    Sub SendInitialReport()
        ' When SQL logging is switched off, no connection is built and nothing is sent.
        If bln_SQLLogging = False Then Exit Sub
        ' This start time only feeds the elapsed-seconds figure in the success message.
        Dim dtm_SQLStart As DateTime = Now
        Dim sqlCONBuild As New SqlConnectionStringBuilder("Server=" & str_SQLServer & ";Database=" & str_SQLDatabase)
        ' Trusted authentication uses the current Windows identity; otherwise a SQL login is set
        ' through the builder's UserID and Password properties.
        If bln_SQLTrustedAuth = True Then
            sqlCONBuild.IntegratedSecurity = True
        Else
            sqlCONBuild.UserID = str_SQLUsername
            sqlCONBuild.Password = str_SQLPassword
        End If
        Dim sqlConnect As New SqlConnection(sqlCONBuild.ConnectionString)
        Dim sqlCommand As New SqlCommand
        sqlCommand.Connection = sqlConnect
        Try
            sub_DebugMessage(vbTab & "Logging: Sending Applications Report...", False, MsgBoxStyle.Information, False)
            ' With no network, Exit Sub leaves the whole method before any connection is opened.
            If My.Computer.Network.IsAvailable = False Then sub_DebugMessage(vbTab & "Logging: No Network Connection Available", False, MsgBoxStyle.Information, False) : Exit Sub
            sqlConnect.Open()
        Catch ex As Exception
            sub_DebugMessage(vbTab & "Logging: ERROR: Unable to connect to SQL Database. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
        Try
            Dim intMachineRecords As Integer = 0
            ' Parameters added here stay on sqlCommand, so the UPDATE or INSERT below reuses the
            ' same name and serial values.
            sub_SetSQLParameter(sqlCommand, "@MachineName", str_EnvComputerName)
            sub_SetSQLParameter(sqlCommand, "@MachineSerial", str_EnvComputerSerial)
            sqlCommand.CommandText = "SELECT Count(MachineName) FROM MachineInformation WHERE MachineName=@MachineName AND MachineSerial=@MachineSerial;"
            ' The count picks the statement: for example, 1 existing row gives an UPDATE of the
            ' run time, and 0 gives an INSERT.
            intMachineRecords = sqlCommand.ExecuteScalar
            ' @RunTime is added after the SELECT because only the UPDATE and INSERT refer to it.
            sub_SetSQLParameter(sqlCommand, "@RunTime", func_ReturnSQLDate(dtm_AppStartTime))
            If intMachineRecords > 0 Then
                sqlCommand.CommandText = "UPDATE MachineInformation SET ComplianceLastRunTime=@RunTime WHERE MachineName=@MachineName AND MachineSerial=@MachineSerial;"
            Else
                ' With no column list, the INSERT depends on MachineInformation's column order:
                ' name, serial, run time.
                sqlCommand.CommandText = "INSERT INTO MachineInformation VALUES(@MachineName,@MachineSerial,@RunTime);"
            End If
            sqlCommand.ExecuteNonQuery()
            ' Rounds to two decimals, so 0.4567 seconds is logged as 0.46.
            Dim dblSeconds = Math.Round((Now - dtm_SQLStart).TotalSeconds, 2)
            sub_DebugMessage(vbTab & "Logging: Initial Report Sent Successfully (took " & dblSeconds & " seconds)", False, MsgBoxStyle.Information, False)
        Catch ex As Exception
            sub_DebugMessage(vbTab & "Logging: ERROR: Unable to Send Initial Report. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
        ' Close has its own Try, so a failure there is only logged.
        Try
            sqlConnect.Close()
        Catch ex As Exception
            sub_DebugMessage(vbTab & "Logging: ERROR: Unable to close connection to SQL DB. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
    End Sub

    Sub SendApplicationReport(arr_ApplicationsToLog As ArrayList)
        If bln_SQLLogging = False Then Exit Sub
        Dim dtm_SQLStart As DateTime = Now
        Dim sqlCONBuild As New SqlConnectionStringBuilder("Server=" & str_SQLServer & ";Database=" & str_SQLDatabase)
        If bln_SQLTrustedAuth = True Then
            sqlCONBuild.IntegratedSecurity = True
        Else
            sqlCONBuild.UserID = str_SQLUsername
            sqlCONBuild.Password = str_SQLPassword
        End If
        Dim sqlConnect As New SqlConnection(sqlCONBuild.ConnectionString)
        Dim sqlCommand As New SqlCommand
        sqlCommand.Connection = sqlConnect
        Try
            sub_DebugMessage(vbTab & "Logging: Sending Applications Report...", False, MsgBoxStyle.Information, False)
            If My.Computer.Network.IsAvailable = False Then sub_DebugMessage(vbTab & "Logging: No Network Connection Available", False, MsgBoxStyle.Information, False) : Exit Sub
            sqlConnect.Open()
        Catch ex As Exception
            sub_DebugMessage(vbTab & "Logging: ERROR: Unable to connect to SQL Database. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
        ' In report-only mode, this machine's earlier AppReporting rows are deleted first, so the
        ' table keeps only the list from this run.
        If bln_ReportOnlyMode = True Then
            Try
                sub_SetSQLParameter(sqlCommand, "@MachineName", str_EnvComputerName)
                sub_SetSQLParameter(sqlCommand, "@MachineSerial", str_EnvComputerSerial)
                sqlCommand.CommandText = "DELETE FROM AppReporting WHERE MachineName=@MachineName AND MachineSerial=@MachineSerial;"
                sqlCommand.ExecuteNonQuery()
                Dim dblSeconds = Math.Round((Now - dtm_SQLStart).TotalSeconds, 2)
                sub_DebugMessage(vbTab & "Logging: Existing Records Removed Successfully (took " & dblSeconds & " seconds)", False, MsgBoxStyle.Information, False)
            Catch ex As Exception
                sub_DebugMessage(vbTab & "Logging: ERROR: Unable to Remove Existing Records. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
            End Try
        End If
        ' Each element is cast to struct_ActionApplication. Each insert has its own Try, so one
        ' failed application does not stop the others.
        For Each Application As struct_ActionApplication In arr_ApplicationsToLog
            Try
                ' All eight values are set again on each pass. Because sub_SetSQLParameter updates
                ' existing names, the parameter collection stops growing after the first
                ' application.
                sub_SetSQLParameter(sqlCommand, "@MachineName", str_EnvComputerName)
                sub_SetSQLParameter(sqlCommand, "@MachineSerial", str_EnvComputerSerial)
                sub_SetSQLParameter(sqlCommand, "@RunTime", func_ReturnSQLDate(dtm_AppStartTime))
                sub_SetSQLParameter(sqlCommand, "@UserName", str_EnvDomainUserName)
                sub_SetSQLParameter(sqlCommand, "@AppName", Application.Name)
                ' Passing True stores an empty or missing Version, GUID or uninstall string as
                ' NULL rather than an empty string.
                sub_SetSQLParameter(sqlCommand, "@Version", Application.Version, True)
                sub_SetSQLParameter(sqlCommand, "@GUID", Application.WindowsInstallerGUID, True)
                sub_SetSQLParameter(sqlCommand, "@Uninstall", Application.UninstallString, True)
                ' Every new row starts with the literal status 'Queued', which
                ' SendApplicationStatus later overwrites.
                sqlCommand.CommandText = "INSERT INTO AppReporting VALUES(@MachineName,@MachineSerial,@RunTime,@UserName,@AppName,@Version,@GUID,@Uninstall,'Queued');"
                sqlCommand.ExecuteNonQuery()
                ' Elapsed time is measured from the method's start, so the figure grows with each
                ' application logged.
                Dim dblSeconds = Math.Round((Now - dtm_SQLStart).TotalSeconds, 2)
                sub_DebugMessage(vbTab & "Logging: Application Report Sent Successfully (took " & dblSeconds & " seconds)", False, MsgBoxStyle.Information, False)
            Catch ex As Exception
                sub_DebugMessage(vbTab & "Logging: ERROR: Unable to Send Application Report for " & Application.Name & ". Error: " & ex.Message, False, MsgBoxStyle.Information, False)
            End Try
        Next
        Try
            sqlConnect.Close()
        Catch ex As Exception
            sub_DebugMessage(vbTab & "Logging: ERROR: Unable to close connection to SQL DB. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
    End Sub

    Sub SendApplicationStatus(ByVal str_Name As String, ByVal str_Status As String)
        If bln_SQLLogging = False Then Exit Sub
        Dim dtm_SQLStart As DateTime = Now
        Dim sqlCONBuild As New SqlConnectionStringBuilder("Server=" & str_SQLServer & ";Database=" & str_SQLDatabase)
        If bln_SQLTrustedAuth = True Then
            sqlCONBuild.IntegratedSecurity = True
        Else
            sqlCONBuild.UserID = str_SQLUsername
            sqlCONBuild.Password = str_SQLPassword
        End If
        Dim sqlConnect As New SqlConnection(sqlCONBuild.ConnectionString)
        Dim sqlCommand As New SqlCommand
        sqlCommand.Connection = sqlConnect
        Try
            sub_DebugMessage(vbTab & "Logging: Sending Application Status Report for " & str_Name & "...", False, MsgBoxStyle.Information, False)
            If My.Computer.Network.IsAvailable = False Then sub_DebugMessage(vbTab & "Logging: No Network Connection Available", False, MsgBoxStyle.Information, False) : Exit Sub
            sqlConnect.Open()
        Catch ex As Exception
            sub_DebugMessage(vbTab & "Logging: ERROR: Unable to connect to SQL Database. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
        Try
            ' The WHERE clause must match all five values. If no row matches, the UPDATE changes
            ' zero rows and the success message is still logged.
            sub_SetSQLParameter(sqlCommand, "@Status", str_Status)
            sub_SetSQLParameter(sqlCommand, "@MachineName", str_EnvComputerName)
            sub_SetSQLParameter(sqlCommand, "@MachineSerial", str_EnvComputerSerial)
            sub_SetSQLParameter(sqlCommand, "@RunTime", func_ReturnSQLDate(dtm_AppStartTime))
            sub_SetSQLParameter(sqlCommand, "@UserName", str_EnvDomainUserName)
            sub_SetSQLParameter(sqlCommand, "@AppName", str_Name)
            sqlCommand.CommandText = "UPDATE AppReporting SET AppStatus=@Status WHERE MachineName=@MachineName AND MachineSerial=@MachineSerial AND ComplianceRunTime=@RunTime AND MachineUsername=@UserName AND AppName=@AppName;"
            sqlCommand.ExecuteNonQuery()
            Dim dblSeconds = Math.Round((Now - dtm_SQLStart).TotalSeconds, 2)
            sub_DebugMessage(vbTab & "Logging: Application Status Report Sent Successfully for " & str_Name & " (took " & dblSeconds & " seconds)", False, MsgBoxStyle.Information, False)
        Catch ex As Exception
            sub_DebugMessage(vbTab & "Logging: ERROR: Unable to Send Application Status for " & str_Name & ". Error: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
        Try
            sqlConnect.Close()
        Catch ex As Exception
            sub_DebugMessage(vbTab & "Logging: ERROR: Unable to close connection to SQL DB. Error: " & ex.Message, False, MsgBoxStyle.Information, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a named parameter or overwrites its value, so one SqlCommand can carry the same names
    ''' across several statements. Nothing becomes "". With blnEmptyAsNull, both Nothing and ""
    ''' become DBNull.Value, because VB's string "=" treats Nothing as equal to "".
    ''' </summary>
    Private Sub sub_SetSQLParameter(ByVal sqlCommand As SqlCommand, ByVal strName As String, ByVal strValue As String, Optional ByVal blnEmptyAsNull As Boolean = False)
        Dim objValue As Object = strValue
        If strValue Is Nothing Then objValue = ""
        If blnEmptyAsNull And strValue = "" Then objValue = DBNull.Value
        ' Checking the name first avoids adding a second parameter with the same name.
        ' AddWithValue infers the SQL type from the value, so a string becomes a string parameter.
        If sqlCommand.Parameters.Contains(strName) Then
            sqlCommand.Parameters(strName).Value = objValue
        Else
            sqlCommand.Parameters.AddWithValue(strName, objValue)
        End If
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a SQL string literal; for example it's
    ''' becomes it''s.
    ''' </summary>
    Private Function func_SanitiseSQLString(ByVal sSQLString As String) As String
        sSQLString = Replace(sSQLString, "'", "''")
        Return sSQLString
    End Function

End Class
