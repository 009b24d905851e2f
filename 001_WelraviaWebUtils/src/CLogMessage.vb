''' <summary>
''' Pairs a log text with its enLogLevel; ToString returns only the text and drops the level.
''' </summary>
Public Class CLogMessage

    Public Message As String
    Public LogLevel As enLogLevel

    Public Sub New(msg As String, level As enLogLevel)
        Message = msg
        LogLevel = level
    End Sub

    Public Overrides Function ToString() As String
        Return Message
    End Function
End Class
