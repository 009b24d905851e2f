' Runs stored procedures and other SQL commands against the write connection string, and times
' each call for optional logging. Callers build a command with GetNewCommand and CreateParameter,
' then pass it to one Execute method. That method opens the connection if needed, runs the
' command, and closes and disposes both command and connection on every path. Each Execute call
' reports Enter, Done with elapsed ticks, or Error with the message to RecordPerformanceLog.
' Depending on PerformanceLoggingMode and the query threshold, that method writes log lines, feeds
' the shared Stats counters or calls SystemMonitor. A logging session ends on the first logged
' call after MaxLogginSessionMinutes minute boundaries have passed since the mode last changed.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Transactions
Imports System.Configuration
Imports System.Web.Configuration
Imports Welravia.Library.Utils


Public Class CDataCommonV2

	''' <summary>
	''' Starts at None, so logging stays off until the setter runs; the setter also stamps the
	''' session start time.
	''' </summary>
	Private Shared _PerformanceLoggingMode As enSQLPerformanceLog = enSQLPerformanceLog.None
	Public Shared Property PerformanceLoggingMode() As enSQLPerformanceLog
		Get
			Return _PerformanceLoggingMode
		End Get
		Set(value As enSQLPerformanceLog)
			' Only a real change restarts the session clock, so assigning the current mode again
			' keeps the running session and its counters.
			If value <> _PerformanceLoggingMode Then
				_PerformanceLoggingMode = value
				_PerformanceLoggingModeChangedOn = Date.Now
				' Entering a counter mode starts an empty set of counters, and setting EnableStats
				' also restarts the CStats expiry clock.
				If _PerformanceLoggingMode = enSQLPerformanceLog.Counter OrElse _PerformanceLoggingMode = enSQLPerformanceLog.LogFilePlusCounter Then
					Stats.Reset()
					Stats.EnableStats = True
				End If

				If PerformanceLoggingMode = enSQLPerformanceLog.None Then
					'turn off stats
					Stats.Reset()
					Stats.EnableStats = False
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Time of the last mode change; RecordPerformanceLog measures session length from this value.
	''' </summary>
	Private Shared _PerformanceLoggingModeChangedOn As Date

	''' <summary>
	''' Session length in minutes, read in the shared constructor; it is also the base for
	''' Stats.TimeLimitMinutes.
	''' </summary>
	Public Shared MaxLogginSessionMinutes As Integer
	''' <summary>
	''' Replaceable source of connection strings; every connection from GetNewConnection uses its
	''' write string.
	''' </summary>
	Public Shared ConnectionStringProvider As IConnectionStringProvider = New CConnectionStringProviderBasic()
	Private Shared ReadOnly Property ConnectionString() As String
		Get
			Return ConnectionStringProvider.GetWriteConnectionString

		End Get
	End Property

	Shared Sub New()
		' Any failure here is swallowed, and the fields keep their initial values.
		Try
			MaxLogginSessionMinutes = CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("CacheCollectionTimeLimitMinutes"), 20)
			' With the default of 20, a session ends after 20 minute boundaries while Stats
			' expires after 22, so the session check in RecordPerformanceLog normally clears the
			' counters first.
			Stats = New CStats() With {.TimeLimitMinutes = MaxLogginSessionMinutes + 2}

		Catch ex As Exception
			'nothing can be done
		End Try
	End Sub

	Public Shared Function GetNewTransactionScope() As TransactionScope
		' Defaults to a two-minute timeout.
		Return GetNewTransactionScope(2)
	End Function

	Public Shared Function GetNewTransactionScope(timeoutMinute As Double) As TransactionScope
		Dim options As New TransactionOptions()
		options.IsolationLevel = System.Transactions.IsolationLevel.ReadCommitted
		options.Timeout = TimeSpan.FromMinutes(timeoutMinute)
		' Required joins an ambient transaction when one exists and otherwise starts a new one,
		' here at ReadCommitted isolation.
		Return New TransactionScope(TransactionScopeOption.Required, options)
	End Function

	''' <summary>
	''' Shared counters created in the shared constructor; RecordPerformanceLog also locks on this
	''' object to end a session.
	''' </summary>
	Public Shared Stats As CStats

	''' <summary>
	''' SQL Performance logging delegate
	''' </summary>
	Public Delegate Sub DelegateSystemMonitor(Label As String, LabelSub As String, ValueNum As Double, ValueString As String)

	''' <summary>
	''' This function controls where errors should be reported.  It should be attached by the consumer
	''' </summary>
	Public Shared SystemMonitor As DelegateSystemMonitor = Nothing
	''' <summary>
	''' The threshold for queries. If it is less or equal to 0, it will not be checked.
	''' </summary>
	Public Shared QueryMonitorThresholdInMilliseconds As Integer = 0

	''' <summary>
	''' The Execute methods call this in the success or catch branch and again in Finally, so it
	''' runs at least twice per call.
	''' </summary>
	Public Shared Sub CloseConnection(cnn As SqlConnection)
		cnn.Close()
		cnn.Dispose()
	End Sub

	Public Shared Function GetNewConnection() As SqlConnection
		Return New SqlConnection(ConnectionString)
	End Function

	Public Shared Function GetNewCommand(strSP As String) As SqlCommand
		Return GetNewCommand(strSP, Nothing)
	End Function

	''' <summary>
	''' The connection is not opened here; the Execute methods open it. Because they also close and
	''' dispose it, a connection passed in is closed after one Execute call.
	''' </summary>
	Public Shared Function GetNewCommand(strSP As String, Connection As SqlConnection) As SqlCommand
		Dim objCommand As SqlCommand
		If Connection Is Nothing Then
			' Nothing means a new connection built from the write connection string.
			objCommand = New SqlCommand(strSP, GetNewConnection)
		Else
			objCommand = New SqlCommand(strSP, Connection)
		End If
		objCommand.CommandTimeout = CUtils.CommandTimeout
		objCommand.CommandType = CommandType.StoredProcedure
		Return objCommand
	End Function

	''' <summary>
	''' Direction stays at the SqlParameter default of Input.
	''' </summary>
	Public Shared Function CreateParameter(strField As String, objValue As Object, intType As SqlDbType) As SqlParameter
		Return New SqlParameter(strField, intType) With {.Value = objValue}
	End Function

	Public Shared Function CreateParameter(strField As String, objValue As Object, intType As SqlDbType, intDirection As ParameterDirection) As SqlParameter
		Return New SqlParameter(strField, intType) With {.Value = objValue, .Direction = intDirection}
	End Function


	''' <summary>
	''' Fills a new DataSet into one table named "table"; the timing covers opening the connection
	''' as well as the fill.
	''' </summary>
	Public Shared Function ExecuteDataSet(command As SqlCommand) As DataSet
		Dim da As New SqlDataAdapter(command)
		Dim ds As New DataSet

		Try
			' Elapsed.Ticks are TimeSpan ticks of 100 ns, which RecordPerformanceLog converts
			' using TicksPerMillisecond.
			Dim sw As Stopwatch = Stopwatch.StartNew
			RecordPerformanceLog(command, "ExecuteDataSet", "Enter")

			If (command.Connection.State <> ConnectionState.Open) Then
				command.Connection.Open()
			End If
			da.Fill(ds, "table")
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteDataSet", "Done", sw.Elapsed.Ticks)
			command.Dispose()
			Return ds
		Catch ex As Exception
			CloseConnection(command.Connection)
			' No timeTaken is passed, so the log records -1.
			RecordPerformanceLog(command, "ExecuteDataSet", "Error|" & ex.Message)
			command.Dispose()
			Throw ex
		Finally

			' Runs after both the return and the rethrow, so the connection is released even when
			' logging in the catch branch fails.
			CloseConnection(command.Connection)
			command.Dispose()
		End Try
	End Function
	''' <summary>
	''' Values of None or below skip the logging block, but SystemMonitor is still checked
	''' afterwards, so threshold and error reports work even with logging off.
	''' </summary>
	Private Shared Sub RecordPerformanceLog(command As SqlCommand, func As String, msg As String, Optional timeTaken As Long = -1)

		If PerformanceLoggingMode <= enSQLPerformanceLog.None OrElse command Is Nothing Then
			'nothing to do
		Else


			' On session expiry this reports the counters, switches logging to None and returns,
			' so this call is neither logged nor passed to SystemMonitor. DateDiff counts minute
			' boundaries crossed, not whole minutes elapsed.
			' One thread at a time ends a session, so the report is sent once.
			SyncLock Stats
				If Math.Abs(DateDiff(Microsoft.VisualBasic.DateInterval.Minute, _PerformanceLoggingModeChangedOn, Date.Now)) > MaxLogginSessionMinutes Then
					If PerformanceLoggingMode = enSQLPerformanceLog.Counter OrElse PerformanceLoggingMode = enSQLPerformanceLog.LogFilePlusCounter Then
						Stats.SendEmailReport()
						Stats.EnableStats = False
						Stats.Reset()

					End If
					' Going through the property setter also clears and disables Stats and
					' restamps the change time.
					PerformanceLoggingMode = enSQLPerformanceLog.None
					Return
				End If
			End SyncLock

			'log every single details
			If PerformanceLoggingMode = enSQLPerformanceLog.LogFile OrElse PerformanceLoggingMode = enSQLPerformanceLog.LogFilePlusCounter Then
				' Stored procedure names are logged whole; dynamic SQL is cut to 200 characters
				' with CRLFs removed, so each entry stays on one log line.
				If command.CommandType = CommandType.StoredProcedure Then
					CUtils.LogMessage("SQL_SP||" & msg & "|" & timeTaken & "|" & command.CommandText, enLogLevel.SQLQUeryPerformance)
				Else
					CUtils.LogMessage("SQL_DYN||" & msg & "|" & timeTaken & "|" & Replace(CUtils.CutOffLongString(command.CommandText, 200), vbCrLf, ""), enLogLevel.SQLQUeryPerformance)
				End If
			ElseIf PerformanceLoggingMode = enSQLPerformanceLog.LogFileDetailed AndAlso msg = "Done" Then
				' Detailed mode writes only completed calls, skipping Enter and Error, and appends
				' each parameter as ,name:value after the procedure name.
				If command.CommandType = CommandType.StoredProcedure Then
					'log all parameter
					Dim ParamDetail As New StringBuilder
					For Each p As SqlParameter In command.Parameters
						ParamDetail.Append("," & p.ParameterName & ":" & CLibraryUtils.ForceString(p.Value))
					Next
					CUtils.LogMessage("SQL_SP||" & msg & "|" & timeTaken & "|" & command.CommandText & ParamDetail.ToString, enLogLevel.SQLQUeryPerformance)
				Else
					CUtils.LogMessage("SQL_DYN||" & msg & "|" & timeTaken & "|" & Replace(CUtils.CutOffLongString(command.CommandText, 200), vbCrLf, ""), enLogLevel.SQLQUeryPerformance)
				End If

			End If

			' Counters take only Done calls; all dynamic SQL shares the NOT_STORED_PROCEDURE key,
			' so its average mixes every dynamic query.
			If PerformanceLoggingMode = enSQLPerformanceLog.Counter OrElse PerformanceLoggingMode = enSQLPerformanceLog.LogFilePlusCounter Then
				If msg = "Done" Then
					If command.CommandType = CommandType.StoredProcedure Then
						Stats.AddStat(command.CommandText, timeTaken)
					Else
						Stats.AddStat("NOT_STORED_PROCEDURE", timeTaken)
					End If
				End If
			End If
		End If

		' This sits outside the mode check, so it runs whatever the logging mode is.
		If SystemMonitor IsNot Nothing Then
			If msg = "Done" Then
				' timeTaken is in TimeSpan ticks. TicksPerMillisecond is a Long, so large thresholds don't
				' overflow Integer. For example, a 500 ms threshold compares against 5,000,000 ticks.
				If QueryMonitorThresholdInMilliseconds > 0 AndAlso timeTaken > TimeSpan.TicksPerMillisecond * QueryMonitorThresholdInMilliseconds Then
					SystemMonitor.Invoke("SQL-Execution", command.CommandText, timeTaken / TimeSpan.TicksPerMillisecond, Nothing)
				End If
			Else
				' Error calls pass no timeTaken, so ValueNum arrives as -1 / 10,000 = -0.0001, and
				' the error text is sent in ValueString.
				If msg.StartsWith("Error|") Then
					SystemMonitor.Invoke("SQL-Error", command.CommandText, timeTaken / TimeSpan.TicksPerMillisecond, msg)
				End If

			End If
		End If

	End Sub

	''' <summary>
	''' Adds the result to the caller's DataSet under tblName and returns that same instance rather
	''' than a new one.
	''' </summary>
	Public Shared Function ExecuteAppendDataSet(command As SqlCommand, ds As DataSet, tblName As String) As DataSet
		Dim da As New SqlDataAdapter(command)

		Try

			Dim sw As Stopwatch = Stopwatch.StartNew
			RecordPerformanceLog(command, "ExecuteAppendDataSet", "Enter")

			If (command.Connection.State <> ConnectionState.Open) Then
				command.Connection.Open()
			End If
			da.Fill(ds, tblName)
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteAppendDataSet", "Done", sw.Elapsed.Ticks)
			command.Dispose()
			Return ds
		Catch ex As Exception
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteAppendDataSet", "Error|" & ex.Message)
			command.Dispose()
			Throw ex
		Finally
			CloseConnection(command.Connection)
			command.Dispose()
		End Try
	End Function

	''' <summary>
	''' The populator runs while the reader is open and must finish reading before it returns,
	''' because the connection is closed right after; its result should not keep the reader.
	''' </summary>
	Public Shared Function ExecuteSafeDataReader(Of itemType)(command As SqlCommand, populator As Func(Of CSafeDataReader, itemType)) As itemType
		Dim wrapper As CSafeDataReader

		Try
			Dim sw As Stopwatch = Stopwatch.StartNew
			RecordPerformanceLog(command, "ExecuteSafeDataReader", "Enter")

			If (command.Connection.State <> ConnectionState.Open) Then
				command.Connection.Open()
			End If
			wrapper = New CSafeDataReader(command.ExecuteReader)
			Dim ret As itemType = populator(wrapper)
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteSafeDataReader", "Done", sw.Elapsed.Ticks)
			command.Dispose()
			wrapper.Close()
			Return ret
		Catch ex As Exception
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteSafeDataReader", "Error|" & ex.Message)
			command.Dispose()
			Throw ex
		Finally

			CloseConnection(command.Connection)
			command.Dispose()
		End Try
	End Function

	''' <summary>
	''' Same flow as ExecuteSafeDataReader, but the populator gets the raw SqlDataReader.
	''' </summary>
	Public Shared Function ExecuteDataReader(Of itemType)(command As SqlCommand, populator As Func(Of SqlDataReader, itemType)) As itemType
		Dim dr As SqlDataReader

		Try
			Dim sw As Stopwatch = Stopwatch.StartNew
			RecordPerformanceLog(command, "ExecuteDataReader", "Enter")

			If (command.Connection.State <> ConnectionState.Open) Then
				command.Connection.Open()
			End If
			dr = command.ExecuteReader
			Dim ret As itemType = populator(dr)
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteSafeDataReader", "Done", sw.Elapsed.Ticks)
			command.Dispose()
			dr.Close()
			Return ret
		Catch ex As Exception
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteDataReader", "Error|" & ex.Message)
			command.Dispose()
			Throw ex
		Finally

			CloseConnection(command.Connection)
			command.Dispose()
		End Try
	End Function


	''' <summary>
	''' Returns the value SqlCommand.ExecuteNonQuery reports, timed and cleaned up like the other
	''' Execute methods.
	''' </summary>
	Public Shared Function ExecuteNonQuery(command As SqlCommand) As Integer

		Try
			Dim sw As Stopwatch = Stopwatch.StartNew
			RecordPerformanceLog(command, "ExecuteNonQuery", "Enter")

			If (command.Connection.State <> ConnectionState.Open) Then
				command.Connection.Open()
			End If
			Dim ret As Integer = command.ExecuteNonQuery
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteSafeDataReader", "Done", sw.Elapsed.Ticks)
			command.Dispose()
			Return ret
		Catch ex As Exception
			CloseConnection(command.Connection)
			RecordPerformanceLog(command, "ExecuteNonQuery", "Error|" & ex.Message)
			command.Dispose()
			Throw ex
		Finally

			CloseConnection(command.Connection)
			command.Dispose()
		End Try
	End Function
End Class
