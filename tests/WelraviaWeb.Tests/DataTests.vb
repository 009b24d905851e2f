Imports System.Configuration

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in on the port of App.config's connection string, with a new database,
''' the schema and the procedures under Data/.
''' </summary>
Public Class CStandInFixture
    Implements IDisposable

    Private ReadOnly _process As Process

    Public Sub New()
        CTestConfig.Ensure()
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        Dim data = Path.Combine(baseDir, "Data")
        Dim dll = Path.GetFullPath(Path.Combine(baseDir, "../../../../../stubs/SqlServerStandIn/bin", New DirectoryInfo(baseDir).Parent.Name, "net10.0/SqlServerStandIn.dll"))
        Dim port = New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString).DataSource.Split(","c)(1)
        Dim database = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sqlite")
        _process = Process.Start(New ProcessStartInfo("dotnet", $"""{dll}"" --port {port} --database ""{database}"" --procedures ""{data}/procedures"" --schema ""{data}/schema.sql""") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        If _process.StandardOutput.ReadLine() Is Nothing Then Throw New Exception(_process.StandardError.ReadToEnd())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
    End Sub
End Class

Public Class DataTests
    Implements IClassFixture(Of CStandInFixture)

    Private Shared Function ItemCommand(sp As String, prefix As String) As SqlCommand
        Dim command = CDataCommonV2.GetNewCommand(sp)
        command.Parameters.Add(CDataCommonV2.CreateParameter("@Prefix", prefix, SqlDbType.NVarChar))
        Return command
    End Function

    Private Shared Function Count(prefix As String) As Integer
        Dim command = ItemCommand("spItemCount", prefix)
        Dim total = CDataCommonV2.CreateParameter("@Total", DBNull.Value, SqlDbType.Int, ParameterDirection.Output)
        command.Parameters.Add(total)
        CDataCommonV2.ExecuteNonQuery(command)
        Return CInt(total.Value)
    End Function

    Private Shared Function AddItem(command As SqlCommand, name As Object, Optional note As Object = Nothing) As SqlParameter
        command.Parameters.Add(CDataCommonV2.CreateParameter("@Name", name, SqlDbType.VarChar))
        command.Parameters.Add(CDataCommonV2.CreateParameter("@Price", 2.5D, SqlDbType.Decimal))
        command.Parameters.Add(CDataCommonV2.CreateParameter("@Qty", 3, SqlDbType.Int))
        command.Parameters.Add(CDataCommonV2.CreateParameter("@Active", True, SqlDbType.Bit))
        command.Parameters.Add(CDataCommonV2.CreateParameter("@AddedOn", New Date(2024, 5, 6, 7, 8, 9), SqlDbType.DateTime))
        command.Parameters.Add(CDataCommonV2.CreateParameter("@Note", If(note, DBNull.Value), SqlDbType.NVarChar))
        Dim newId = CDataCommonV2.CreateParameter("@NewID", DBNull.Value, SqlDbType.BigInt, ParameterDirection.Output)
        command.Parameters.Add(newId)
        Return newId
    End Function

    Private Shared Sub AddOldStyle(name As String)
        Dim command = CDataCommon.GetNewCommand("spItemAdd")
        AddItem(command, name)
        Assert.Equal(1, CDataCommon.ExecuteNonQuery(command))
    End Sub

    <Fact>
    Public Sub DataCommonV2CallsStoredProcedures()
        Dim command = CDataCommonV2.GetNewCommand("dbo.spItemAdd")
        Dim firstId = AddItem(command, "v2-pen", "blue")
        Assert.Equal(1, CDataCommonV2.ExecuteNonQuery(command))
        Assert.Equal(ConnectionState.Closed, command.Connection.State)
        command = CDataCommonV2.GetNewCommand("spItemAdd")
        Dim secondId = AddItem(command, "v2-cap")
        CDataCommonV2.ExecuteNonQuery(command)
        Assert.Equal(CLng(firstId.Value) + 1, secondId.Value)

        Dim ds = CDataCommonV2.ExecuteDataSet(ItemCommand("spItemList", "v2-"))
        Dim rows = ds.Tables("table").Rows
        Assert.Equal(2, rows.Count)
        Assert.Equal({"v2-pen", "2.5", "3", "True", "2024-05-06 07:08:09", "blue"},
                     {rows(0)("Name"), rows(0)("Price"), rows(0)("Qty"), rows(0)("Active"), CDate(rows(0)("AddedOn")).ToString("yyyy-MM-dd HH:mm:ss"), rows(0)("Note")}.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
        Assert.Equal(DBNull.Value, rows(1)("Note"))
        CDataCommonV2.ExecuteAppendDataSet(ItemCommand("spItemList", "v2-"), ds, "items")
        CDataCommonV2.ExecuteAppendDataSet(ItemCommand("spItemList", "v2-pen"), ds, "items")
        Assert.Equal(3, ds.Tables("items").Rows.Count)

        Dim notes = CDataCommonV2.ExecuteSafeDataReader(ItemCommand("spItemList", "v2-"),
            Function(reader)
                Dim found As New List(Of Object)
                While reader.Read()
                    found.Add(reader("Note"))
                End While
                Return found
            End Function)
        Assert.Equal(New Object() {"blue", Nothing}, notes.ToArray())
        Dim names = CDataCommonV2.ExecuteDataReader(ItemCommand("spItemList", "v2-"),
            Function(reader)
                Dim found As New List(Of String)
                While reader.Read()
                    found.Add(reader.GetString(1) & "/" & reader.IsDBNull(6))
                End While
                Return found
            End Function)
        Assert.Equal({"v2-pen/False", "v2-cap/True"}, names)
        Assert.Equal(2, Count("v2-"))
    End Sub

    <Fact>
    Public Sub DataCommonV2PassesSqlErrorsOnAndClosesTheConnection()
        Dim missing = CDataCommonV2.GetNewCommand("spMissing")
        Assert.Contains("spMissing", Assert.Throws(Of SqlException)(Function() CDataCommonV2.ExecuteDataSet(missing)).Message)
        Assert.Equal(ConnectionState.Closed, missing.Connection.State)
        Dim noName = CDataCommonV2.GetNewCommand("spItemAdd")
        AddItem(noName, DBNull.Value)
        Assert.Contains("NOT NULL", Assert.Throws(Of SqlException)(Function() CDataCommonV2.ExecuteNonQuery(noName)).Message)
        Assert.Equal(ConnectionState.Closed, noName.Connection.State)
    End Sub

    <Fact>
    Public Sub PerformanceLoggingLogsCountsMonitorsAndEndsItsSession()
        Dim monitored As New List(Of String)
        CDataCommonV2.SystemMonitor = Sub(label, labelSub, value, text) monitored.Add(label & "|" & labelSub)
        Try
            CDataCommonV2.PerformanceLoggingMode = enSQLPerformanceLog.LogFileDetailed
            CDataCommonV2.ExecuteDataSet(ItemCommand("spItemList", "perf-detail"))
            CDataCommonV2.PerformanceLoggingMode = enSQLPerformanceLog.LogFile
            Count("perf")
            Dim log = UtilsTests.TodaysLog()
            Assert.Matches("\tSQLQUeryPerformance\tSQL_SP\|\|Done\|\d+\|spItemList,@Prefix:perf-detail\r", log)
            Assert.Contains(vbTab & "SQLQUeryPerformance" & vbTab & "SQL_SP||Enter|-1|spItemCount" & vbCrLf, log)
            Assert.Matches("\tSQL_SP\|\|Done\|\d+\|spItemCount\r", log)
            Assert.Empty(monitored)

            CDataCommonV2.PerformanceLoggingMode = enSQLPerformanceLog.Counter
            CDataCommonV2.QueryMonitorThresholdInMilliseconds = 1
            CDataCommonV2.ExecuteDataSet(ItemCommand("spItemList", "perf"))
            Count("perf")
            Count("perf")
            Assert.Equal(1, CDataCommonV2.Stats("spItemList").NumHits)
            Assert.Equal(2, CDataCommonV2.Stats("spItemCount").NumHits)
            Assert.Throws(Of SqlException)(Function() CDataCommonV2.ExecuteDataSet(CDataCommonV2.GetNewCommand("spMissing")))
            Assert.Contains("SQL-Execution|spItemList", monitored)
            Assert.Contains("SQL-Error|spMissing", monitored)

            Using smtp As New CTestSmtpServer(CInt(ConfigurationManager.AppSettings("SMTPPort")))
                CDataCommonV2.MaxLogginSessionMinutes = -1
                Count("perf")
                Assert.Equal(enSQLPerformanceLog.None, CDataCommonV2.PerformanceLoggingMode)
                Assert.Contains("<td>spItemCount</td>", Assert.Single(smtp.Messages))
                Assert.Empty(CDataCommonV2.Stats)
            End Using
        Finally
            CDataCommonV2.MaxLogginSessionMinutes = 20
            CDataCommonV2.PerformanceLoggingMode = enSQLPerformanceLog.None
            CDataCommonV2.QueryMonitorThresholdInMilliseconds = 0
            CDataCommonV2.SystemMonitor = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub DataCommonJoinsCallsInOneSharedTransaction()
        CDataCommon.UsePrivateCacheManager = True
        Try
            Dim tx = CDataCommon.GetNewConnectionTx()
            Assert.Same(tx, CDataCommon.GetNewConnectionTx())
            AddOldStyle("tx-keep-1")
            AddOldStyle("tx-keep-2")
            tx.Commit()
            Assert.Equal(0, Count("tx-keep"))
            tx.Commit()
            Assert.Equal(2, Count("tx-keep"))
            Assert.Equal(ConnectionState.Closed, tx.Connection.State)
            CDataCommon.SetExistingConnectionTx(Nothing)

            tx = CDataCommon.GetNewConnectionTx()
            AddOldStyle("tx-drop-1")
            AddOldStyle("tx-drop-2")
            tx.Rollback()
            CDataCommon.SetExistingConnectionTx(Nothing)
            Assert.Equal(0, Count("tx-drop"))

            Dim first = CDataCommon.GetNewCommand("spItemCount")
            Dim second = CDataCommon.GetNewCommand("spItemCount")
            Assert.NotSame(first.Connection, second.Connection)
            Assert.Null(first.Transaction)
        Finally
            CDataCommon.SetExistingConnectionTx(Nothing)
            CDataCommon.UsePrivateCacheManager = False
        End Try
    End Sub

    <Fact>
    Public Sub DataCommonFindsTheSessionTransactionForTheSameUrlOnly()
        Dim context = CTestConfig.NewContext("orders.aspx", "id=1", withSession:=True)
        Dim tx = CDataCommon.GetNewConnectionTx()
        Assert.Same(tx.Transaction, CDataCommon.GetNewCommand("spItemCount").Transaction)
        Dim other = CTestConfig.NewContext("other.aspx", "")
        SessionState.SessionStateUtility.AddHttpSessionStateToContext(other, SessionState.SessionStateUtility.GetHttpSessionStateFromContext(context))
        Assert.Null(CDataCommon.GetExistingConnectionTx())
        HttpContext.Current = context
        Assert.Same(tx, CDataCommon.GetExistingConnectionTx())
        tx.Rollback()
        Assert.Null(CDataCommon.GetExistingConnectionTx())
        Assert.Null(context.Session("cnnTx" & context.Request.RawUrl.GetHashCode()))
    End Sub

    <Fact>
    Public Sub TransactionScopeIsReadCommitted()
        Using scope = CDataCommonV2.GetNewTransactionScope()
            Assert.Equal(Transactions.IsolationLevel.ReadCommitted, Transactions.Transaction.Current.IsolationLevel)
        End Using
    End Sub
End Class
