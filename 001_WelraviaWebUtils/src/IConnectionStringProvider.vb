''' <summary>
''' Keeps read-only and write connection strings separate, one call for each.
''' </summary>
Public Interface IConnectionStringProvider
    Function GetReadOnlyConnectionString() As String
    'Else you update via view which isn't very pretty
    Function GetWriteConnectionString() As String
End Interface
