Imports System.Configuration

''' <summary>
''' Reads the config file's connectionStrings: ConnectionString for writes, ConnectionStringReadOnly
''' for reads, falling back to the write one.
''' </summary>
Public Class CConnectionStringProviderBasic
    Implements IConnectionStringProvider

    Public Function GetReadOnlyConnectionString() As String Implements IConnectionStringProvider.GetReadOnlyConnectionString
        Dim setting = ConfigurationManager.ConnectionStrings("ConnectionStringReadOnly")
        If setting Is Nothing Then Return GetWriteConnectionString()
        Return setting.ConnectionString
    End Function

    Public Function GetWriteConnectionString() As String Implements IConnectionStringProvider.GetWriteConnectionString
        Return ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString
    End Function
End Class
