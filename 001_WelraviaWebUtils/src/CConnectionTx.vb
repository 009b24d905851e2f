Imports System.Data.SqlClient

''' <summary>
''' A connection with its transaction, shared by CDataCommon. Each caller that joins it must end it
''' with Commit or Rollback: the last Commit commits, a Rollback rolls back at once.
''' </summary>
Public Class CConnectionTx
    Public Connection As SqlConnection
    Public Transaction As SqlTransaction
    Public NumTransactions As Integer = 0

    ''' <summary>
    ''' Joins the existing transaction, or opens a new connection with a new transaction.
    ''' </summary>
    Public Shared Function GetConnectionTx(existing As CConnectionTx) As CConnectionTx
        If existing IsNot Nothing Then
            existing.NumTransactions += 1
            Return existing
        End If
        Dim cnnTx As New CConnectionTx()
        cnnTx.Connection = New SqlConnection(CDataCommon.ConnectionStringProvider.GetWriteConnectionString())
        cnnTx.Connection.Open()
        cnnTx.Transaction = cnnTx.Connection.BeginTransaction()
        cnnTx.NumTransactions = 1
        Return cnnTx
    End Function

    Public Sub Commit()
        NumTransactions -= 1
        If NumTransactions = 0 Then
            Transaction.Commit()
            Close()
        End If
    End Sub

    Public Sub Rollback()
        If NumTransactions > 0 Then
            NumTransactions = 0
            Transaction.Rollback()
        End If
        Close()
    End Sub

    Public Sub Close()
        NumTransactions = 0
        Connection.Close()
        Connection.Dispose()
    End Sub
End Class
