''' <summary>
''' Wraps a data reader so that a DBNull column reads as Nothing.
''' </summary>
Public Class CSafeDataReader
    Private _reader As IDataReader

    Public Sub New(reader As IDataReader)
        _reader = reader
    End Sub

    Public Function Read() As Boolean
        Return _reader.Read()
    End Function

    Default Public ReadOnly Property Item(name As String) As Object
        Get
            Dim value As Object = _reader(name)
            If IsDBNull(value) Then Return Nothing
            Return value
        End Get
    End Property

    Public Sub Close()
        _reader.Close()
    End Sub
End Class
