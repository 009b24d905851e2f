' Builds stored-procedure SqlCommands, runs them against SQL Server and lets several calls share
' one connection and transaction (a CConnectionTx). The shared CConnectionTx is kept either per
' thread in a shared dictionary or in the ASP.NET session under a key built from the request URL.
' GetNewCommand binds each command to that shared CConnectionTx when GetExistingConnectionTx finds
' one, and otherwise to a new connection. Each Execute method opens the connection, runs the
' command and passes the connection to CloseExistingConnection, which closes only connections that
' are not the shared one. Every Execute call also reports Enter, Done or Error to
' RecordPerformanceLog, which writes log lines or feeds the shared Stats counters depending on
' PerformanceLoggingMode.
Imports System.Configuration
Imports Welravia.Library.Utils.CLibraryUtils
Imports System.Transactions

<Obsolete("Use CDataCommonV2 moving forward.")>
Public Class CDataCommon


#Region "Performance Logging - legacy integration on April 2016"
    ''' <summary>
    ''' Logging starts switched off and stays off until PerformanceLoggingMode is set.
    ''' </summary>
    Private Shared _PerformanceLoggingMode As enSQLPerformanceLog = enSQLPerformanceLog.None
    ''' <summary>
    ''' RecordPerformanceLog measures the logging session from this moment, and it is reset only
    ''' when the mode actually changes.
    ''' </summary>
    Private Shared _PerformanceLoggingModeChangedOn As DateTime

    ''' <summary>
    ''' Setting the current value again does nothing, so the session timer is not restarted. The
    ''' Counter modes reset and enable Stats, a value of 0 resets and disables it, and the
    ''' log-file-only modes leave Stats as it is.
    ''' </summary>
    Public Shared Property PerformanceLoggingMode As enSQLPerformanceLog
        Get
            Return _PerformanceLoggingMode
        End Get
        Set(ByVal value As enSQLPerformanceLog)
            If value <> _PerformanceLoggingMode Then
                _PerformanceLoggingMode = value
                _PerformanceLoggingModeChangedOn = Date.Now
                If _PerformanceLoggingMode = enSQLPerformanceLog.Counter OrElse _PerformanceLoggingMode = enSQLPerformanceLog.LogFilePlusCounter Then
                    Stats.Reset()
                    Stats.EnableStats = True
                End If
                If PerformanceLoggingMode = 0 Then
                    Stats.Reset()
                    Stats.EnableStats = False
                End If
            End If
        End Set

    End Property

    ''' <summary>
    ''' True keeps the shared CConnectionTx per managed thread in _privateCNNTx, and False keeps it
    ''' in the web session.
    ''' </summary>
    Public Shared UsePrivateCacheManager As Boolean = False
    ''' <summary>
    ''' Entries are keyed by ManagedThreadId and are only added or overwritten, never removed, so
    ''' clearing one stores Nothing under that thread's key.
    ''' </summary>
    Private Shared _privateCNNTx As New Dictionary(Of Long, CConnectionTx)

    ''' <summary>
    ''' Supplies the write connection string for every new connection, and it can be replaced before
    ''' first use.
    ''' </summary>
    Public Shared ConnectionStringProvider As IConnectionStringProvider = New CConnectionStringProviderBasic()

    Public Shared MaxLogginSessionMinutes As Integer
    ''' <summary>
    ''' The value 20 is the fallback passed to ForceInt for the config setting. Stats gets a window
    ''' two minutes longer than MaxLogginSessionMinutes, so 20 gives 22. Any exception is swallowed,
    ''' so if the config read throws, Stats is never assigned here.
    ''' </summary>
    Shared Sub New()

        Try
            MaxLogginSessionMinutes = ForceInt(ConfigurationManager.AppSettings("CacheCollectionTimeLimitMinutes"), 20)
            'set stat values too to be able to follow up with reports
            Stats = New CStats()
            Stats.TimeLimitMinutes = MaxLogginSessionMinutes + 2
        Catch ex As Exception
        End Try
    End Sub
#End Region

    <Obsolete("Use CDataCommonV2 moving forward.")>
    Private Shared ReadOnly Property ConnectionString As String
        Get
            Return ConnectionStringProvider.GetWriteConnectionString()
        End Get
    End Property
    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function GetNewConnection() As SqlClient.SqlConnection
        ' When a shared transaction exists, its open connection is returned rather than a new one,
        ' so callers should release it through CloseExistingConnection instead of closing it
        ' directly.
        Dim cnnTx = GetExistingConnectionTx()
        If cnnTx Is Nothing Then

            ' The new connection is not opened here, because the Execute methods open it on
            ' demand.
            Return New SqlClient.SqlConnection(ConnectionString)
        Else
            Return cnnTx.Connection
        End If
    End Function
    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Sub SetExistingConnectionTx(ByVal cnnTx As CConnectionTx)
        If UsePrivateCacheManager Then
            ' Threads share the one dictionary, so each reads and writes it in turn.
            SyncLock _privateCNNTx
                ' This either adds or replaces the entry, so the last CConnectionTx set on a
                ' thread wins.
                If _privateCNNTx.ContainsKey(Threading.Thread.CurrentThread.ManagedThreadId) = False Then
                    _privateCNNTx.Add(Threading.Thread.CurrentThread.ManagedThreadId, cnnTx)
                Else
                    _privateCNNTx(Threading.Thread.CurrentThread.ManagedThreadId) = cnnTx
                End If
            End SyncLock
        Else

            Try
                ' The session key is "cnnTx" plus the hash of RawUrl, so the transaction is scoped
                ' to both the session and the requested URL. Outside a web request this throws,
                ' and the Catch below ignores it.
                Dim hs = System.Web.HttpContext.Current.Request.RawUrl.GetHashCode
                System.Web.HttpContext.Current.Session("cnnTx" & hs) = cnnTx
                ' Removing the key after assigning Nothing leaves no empty entry behind in the
                ' session.
                If cnnTx Is Nothing Then
                    System.Web.HttpContext.Current.Session.Remove("cnnTx" & hs)
                End If
            Catch ex As Exception
                'ignore
            End Try
        End If
    End Sub
    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function GetExistingConnectionTx() As CConnectionTx
        Dim cnnTx As CConnectionTx

        Try
            ' The thread path returns the stored entry as it is, without the state checks the
            ' session path makes below.
            If UsePrivateCacheManager Then
                SyncLock _privateCNNTx
                    If _privateCNNTx.ContainsKey(Threading.Thread.CurrentThread.ManagedThreadId) = False Then
                        cnnTx = Nothing
                    Else
                        cnnTx = _privateCNNTx(Threading.Thread.CurrentThread.ManagedThreadId)
                    End If
                End SyncLock
                Return cnnTx

            End If

            Dim hs = System.Web.HttpContext.Current.Request.RawUrl.GetHashCode
            If System.Web.HttpContext.Current.Session("cnnTx" & hs) IsNot Nothing Then
                cnnTx = System.Web.HttpContext.Current.Session("cnnTx" & hs)
                ' A session entry is reused only while it has open transactions on an open
                ' connection. Otherwise it is closed and cleared, so a stale entry from an earlier
                ' request is discarded.
                If cnnTx.NumTransactions > 0 And cnnTx.Connection.State = ConnectionState.Open Then
                    Return cnnTx
                Else
                    cnnTx.Close()
                    System.Web.HttpContext.Current.Session("cnnTx" & hs) = Nothing
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Sub CloseExistingConnection(ByVal cnn As SqlClient.SqlConnection)
        Try
            Dim cnnTx = GetExistingConnectionTx()
            If cnnTx IsNot Nothing Then
                ' The shared connection stays open so that later commands in the same transaction
                ' can reuse it.
                If ReferenceEquals(cnnTx.Connection, cnn) Then
                    'do nothing
                Else
                    cnn.Close()
                    cnn.Dispose()
                End If
            Else
                cnn.Close()
                cnn.Dispose()
            End If
        Catch ex As Exception
            ' Errors are only logged at Debug level and never rethrown, so cleanup cannot mask the
            ' caller's own exception.
            CUtils.LogMessage("CdataCommon.CloseExistingConntection Error", ex, enLogLevel.Debug)
        End Try
    End Sub

    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function GetNewConnectionTx() As CConnectionTx
        ' The current ambient transaction, or Nothing, is handed to CConnectionTx.GetConnectionTx,
        ' and the result is kept as the shared transaction that GetNewCommand joins.
        Dim cnnTx As CConnectionTx = CConnectionTx.GetConnectionTx(GetExistingConnectionTx)
        ' Storing the new CConnectionTx makes later GetNewCommand calls that pass no ConnectionTx
        ' join this transaction.
        SetExistingConnectionTx(cnnTx)
        Return cnnTx

    End Function


#Region "Command and Parameters"

    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function GetNewCommand(ByVal strSP As String) As SqlClient.SqlCommand
        Return GetNewCommand(strSP, Nothing)
    End Function
    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function GetNewCommand(ByVal strSP As String, ByVal ConnectionTx As CConnectionTx) As SqlClient.SqlCommand


        ' An explicit ConnectionTx takes priority, and only when none is passed is the shared one
        ' looked up.
        If ConnectionTx Is Nothing Then ConnectionTx = GetExistingConnectionTx()
        If ConnectionTx Is Nothing Then
            GetNewCommand = New SqlClient.SqlCommand(strSP, GetNewConnection())
        Else
            ' Enlisting the command in the transaction makes it commit or roll back together with
            ' the other commands on it.
            GetNewCommand = New SqlClient.SqlCommand(strSP, ConnectionTx.Connection, ConnectionTx.Transaction)
        End If
        GetNewCommand.CommandTimeout = CUtils.CommandTimeout
        ' strSP is treated as a procedure name, so callers who run plain SQL must change
        ' CommandType afterwards. RecordPerformanceLog uses CommandType to choose between the SP
        ' and DYN log formats.
        GetNewCommand.CommandType = CommandType.StoredProcedure

    End Function


    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function CreateParameter(ByVal strField As String, ByVal objValue As Object, ByVal intType As System.Data.SqlDbType) As SqlClient.SqlParameter
        Dim param As New SqlClient.SqlParameter(strField, intType)

        ' The value is stored exactly as given, and the direction stays at the SqlParameter
        ' default unless the overload below sets it.
        param.Value = objValue

        Return param

    End Function
    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function CreateParameter(ByVal strField As String, ByVal objValue As Object, ByVal intType As System.Data.SqlDbType, ByVal intDirection As ParameterDirection) As SqlClient.SqlParameter
        Dim param As New SqlClient.SqlParameter(strField, intType)

        param.Value = objValue
        param.Direction = intDirection
        Return param
    End Function

#End Region

#Region "execute command and returns"

    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function ExecuteDataSet(ByVal command As SqlClient.SqlCommand) As System.Data.DataSet
        Dim da As New SqlClient.SqlDataAdapter(command)
        Dim ds As New System.Data.DataSet

        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()

            RecordPerformanceLog(command, "ExecuteDataSet", "Enter")

            ' The connection is opened only when needed, so a shared transaction's already open
            ' connection is reused as it is.
            If command.Connection.State <> ConnectionState.Open Then command.Connection.Open()


            ' The result always lands in a single table named "table" inside a fresh DataSet.
            da.Fill(ds, "table")
            ' Connections that belong to a transaction are left open. CloseExistingConnection also
            ' leaves the shared connection open even when Transaction is Nothing.
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)

            ' The elapsed time is recorded in Stopwatch ticks, not milliseconds.
            RecordPerformanceLog(command, "ExecuteDataSet", "Done", sw.ElapsedTicks)
            command.Dispose()

            Return ds
        Catch ex As Exception
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            RecordPerformanceLog(command, "ExecuteDataSet", "Error|" & ex.Message)
            command.Dispose()
            Throw ex
        Finally
            ' Finally runs after both the Return and the Throw, so this close and dispose follow
            ' every path.
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            command.Dispose()
        End Try
    End Function
    <Obsolete("Use CDataCommonV2 moving forward.")>
    Private Shared Sub RecordPerformanceLog(ByVal command As SqlClient.SqlCommand, ByVal func As String, ByVal msg As String, Optional ByVal timeTaken As Long = -1)

        ' Nothing is recorded when the mode is not above zero or when command is Nothing.
        If PerformanceLoggingMode > 0 AndAlso command IsNot Nothing Then
            SyncLock Stats
                ' For example, with MaxLogginSessionMinutes at 20 and the mode set at 10:00, a
                ' call at 10:21 gives 21 > 20. The counter report is then emailed, the mode
                ' returns to None, and that call itself is not logged. The lock makes only one
                ' thread perform this shutdown.
                If Math.Abs(DateDiff(DateInterval.Minute, _PerformanceLoggingModeChangedOn, Date.Now)) > MaxLogginSessionMinutes Then
                    If PerformanceLoggingMode = enSQLPerformanceLog.Counter OrElse PerformanceLoggingMode = enSQLPerformanceLog.LogFilePlusCounter Then
                        'send a report with the counters and then reset them
                        Stats.SendEmailReport()
                        Stats.EnableStats = False
                        Stats.Reset()
                    End If

                    PerformanceLoggingMode = enSQLPerformanceLog.None
                    Exit Sub
                End If
            End SyncLock

            ' LogFile modes log Enter, Done and Error. Dynamic SQL is cut to 200 characters with
            ' CRLFs removed so that each entry fits on one log line.
            If PerformanceLoggingMode = enSQLPerformanceLog.LogFile OrElse PerformanceLoggingMode = enSQLPerformanceLog.LogFilePlusCounter Then
                If command.CommandType = CommandType.StoredProcedure Then
                    ' The line format is "SQL_SP||msg|ticks|procedure", and ticks is -1 for Enter
                    ' and Error entries.
                    CUtils.LogMessage("SQL_SP||" & msg & "|" & timeTaken & "|" & command.CommandText, enLogLevel.SQLQUeryPerformance)
                Else
                    CUtils.LogMessage("SQL_DYN||" & msg & "|" & timeTaken & "|" & Replace(CUtils.CutOffLongString(command.CommandText, 200), vbCrLf, ""), enLogLevel.SQLQUeryPerformance)
                End If
            ElseIf PerformanceLoggingMode = enSQLPerformanceLog.LogFileDetailed AndAlso msg = "Done" Then
                If command.CommandType = CommandType.StoredProcedure Then
                    Dim sb As New Text.StringBuilder()
                    For Each param As System.Data.SqlClient.SqlParameter In command.Parameters
                        sb.Append("," & param.ParameterName & ":" & ForceString(param.Value))
                    Next

                    CUtils.LogMessage("SQL_SP||" & msg & "|" & timeTaken & "|" & command.CommandText & sb.ToString(), enLogLevel.SQLQUeryPerformance)
                Else
                    CUtils.LogMessage("SQL_DYN||" & msg & "|" & timeTaken & "|" & Replace(CUtils.CutOffLongString(command.CommandText, 200), vbCrLf, ""), enLogLevel.SQLQUeryPerformance)
                End If
            End If
            ' Counters are updated only on Done and are keyed by procedure name, while all
            ' non-procedure commands share the single "NOT_STORED_PROCEDURE" bucket.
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
    End Sub

    ''' <summary>
    ''' Stats is created by the shared constructor and used as the lock object in
    ''' RecordPerformanceLog.
    ''' </summary>
    Public Shared Stats As CStats

    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function ExecuteAppendDataSet(ByVal command As SqlClient.SqlCommand, ByVal ds As DataSet, ByVal tblName As String) As System.Data.DataSet
        ' The caller's DataSet is filled under tblName and the same instance is returned, so
        ' repeated calls add tables to it, or add rows when tblName already exists.
        Dim da As New SqlClient.SqlDataAdapter(command)

        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()

            RecordPerformanceLog(command, "ExecuteAppendDataSet", "Enter")

            If command.Connection.State <> ConnectionState.Open Then command.Connection.Open()


            da.Fill(ds, tblName)
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)

            RecordPerformanceLog(command, "ExecuteAppendDataSet", "Done", sw.ElapsedTicks)
            command.Dispose()

            Return ds
        Catch ex As Exception
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            RecordPerformanceLog(command, "ExecuteAppendDataSet", "Error|" & ex.Message)
            command.Dispose()
            Throw ex
        Finally
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            command.Dispose()
        End Try
    End Function


    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function ExecuteSafeDataReader(Of itemType)(ByVal command As SqlClient.SqlCommand, ByVal populator As Func(Of CSafeDataReader, itemType)) As itemType
        Dim sr As CSafeDataReader = Nothing

        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()

            RecordPerformanceLog(command, "ExecuteSafeDataReader", "Enter")

            If command.Connection.State <> ConnectionState.Open Then command.Connection.Open()

            ' The populator runs while the reader is open and must read everything it needs,
            ' because the reader and connection are closed before the result is returned.
            sr = New CSafeDataReader(command.ExecuteReader)
            Dim res As itemType = populator(sr)
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)

            RecordPerformanceLog(command, "ExecuteSafeDataReader", "Done", sw.ElapsedTicks)
            command.Dispose()
            sr.Close()

            Return res
        Catch ex As Exception
            ' A shared transaction keeps its connection open, so the reader is closed here.
            If sr IsNot Nothing Then sr.Close()
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            RecordPerformanceLog(command, "ExecuteSafeDataReader", "Error|" & ex.Message)
            command.Dispose()
            Throw ex
        Finally
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            command.Dispose()
        End Try
    End Function


    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function ExecuteDataReader(Of itemType)(ByVal command As SqlClient.SqlCommand, ByVal populator As Func(Of SqlClient.SqlDataReader, itemType)) As itemType
        Dim dr As SqlClient.SqlDataReader = Nothing

        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()

            RecordPerformanceLog(command, "ExecuteDataReader", "Enter")

            If command.Connection.State <> ConnectionState.Open Then command.Connection.Open()

            ' This works like ExecuteSafeDataReader but hands the populator the raw SqlDataReader,
            ' which must not be kept past the populator call.
            dr = command.ExecuteReader
            Dim res As itemType = populator(dr)
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)

            RecordPerformanceLog(command, "ExecuteSafeDataReader", "Done", sw.ElapsedTicks)
            command.Dispose()
            dr.Close()

            Return res
        Catch ex As Exception
            If dr IsNot Nothing Then dr.Close()
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            RecordPerformanceLog(command, "ExecuteDataReader", "Error|" & ex.Message)
            command.Dispose()
            Throw ex
        Finally
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            command.Dispose()
        End Try
    End Function

    <Obsolete("Use CDataCommonV2 moving forward.")>
    Public Shared Function ExecuteNonQuery(ByVal command As SqlClient.SqlCommand) As Integer

        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()

            RecordPerformanceLog(command, "ExecuteNonQuery", "Enter")

            If command.Connection.State <> ConnectionState.Open Then command.Connection.Open()

            ' The returned count is the affected-row number exactly as SqlCommand.ExecuteNonQuery
            ' reports it.
            Dim res As Integer = command.ExecuteNonQuery()
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)

            RecordPerformanceLog(command, "ExecuteSafeDataReader", "Done", sw.ElapsedTicks)
            command.Dispose()

            Return res
        Catch ex As Exception
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            RecordPerformanceLog(command, "ExecuteNonQuery", "Error|" & ex.Message)
            command.Dispose()
            Throw ex
        Finally
            If command.Transaction Is Nothing Then CloseExistingConnection(command.Connection)
            command.Dispose()
        End Try
    End Function

#End Region


End Class
