Imports System.Configuration
Imports System.IO
Imports System.Net.Mail
Imports Welravia.Library.Utils

Public Class CUtils

    ''' <summary>
    ''' The CommandTimeout app setting, else 30 seconds.
    ''' </summary>
    Public Shared ReadOnly Property CommandTimeout As Integer
        Get
            Return CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("CommandTimeout"), 30)
        End Get
    End Property

    Public Shared Function HtmlEncode(str As String) As String
        Return System.Web.HttpUtility.HtmlEncode(str)
    End Function

    Public Shared Function CutOffLongString(str As String, maxLength As Integer) As String
        If str Is Nothing OrElse str.Length <= maxLength Then Return str
        Return str.Substring(0, maxLength)
    End Function

    ''' <summary>
    ''' Appends one tab-separated line (time, level, text) to the day's file in the LogFolder app
    ''' setting. Nothing is written where it is unset, and a failure never reaches the caller.
    ''' </summary>
    Public Shared Sub LogMessage(message As String, level As enLogLevel)
        Try
            Dim folder As String = ConfigurationManager.AppSettings("LogFolder")
            If String.IsNullOrEmpty(folder) Then Return
            Directory.CreateDirectory(folder)
            Dim text As String = CLibraryUtils.ForceString(message).Replace(vbCrLf, "<br/>").Replace(vbLf, "<br/>")
            File.AppendAllText(Path.Combine(folder, "log_" & Date.Now.ToString("yyyy-MM-dd") & ".txt"),
                               Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & level.ToString() & vbTab & text & vbCrLf)
        Catch ex As Exception
            'logging must not break the caller
        End Try
    End Sub

    Public Shared Sub LogMessage(title As String, ex As Exception, level As enLogLevel)
        LogMessage(title & ": " & CLibraryUtils.ForceString(ex), level)
    End Sub

    Public Shared Sub LogMessage(title As String, details As String, level As enLogLevel)
        LogMessage(title & ": " & details, level)
    End Sub

    ''' <summary>
    ''' Sends through the server in the SMTPServer app setting, on SMTPPort (25 where unset).
    ''' </summary>
    Public Shared Sub SendEmail(from As String, [to] As String, cc As String, subject As String, body As String, isHtml As Boolean, attachments As List(Of Attachment), bcc As String)
        Using msg As New MailMessage()
            msg.From = New MailAddress(from)
            msg.To.Add([to])
            If Not String.IsNullOrEmpty(cc) Then msg.CC.Add(cc)
            If Not String.IsNullOrEmpty(bcc) Then msg.Bcc.Add(bcc)
            msg.Subject = subject
            msg.Body = body
            msg.IsBodyHtml = isHtml
            If attachments IsNot Nothing Then
                For Each item In attachments
                    msg.Attachments.Add(item)
                Next
            End If
            Using client As New SmtpClient(ConfigurationManager.AppSettings("SMTPServer"), CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("SMTPPort"), 25))
                client.Send(msg)
            End Using
        End Using
    End Sub

End Class
