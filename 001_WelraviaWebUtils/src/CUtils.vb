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

    Private Shared ReadOnly LogLock As New Object()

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
            Dim now As Date = Date.Now
            SyncLock LogLock
                File.AppendAllText(Path.Combine(folder, "log_" & now.ToString("yyyy-MM-dd") & ".txt"),
                                   now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & level.ToString() & vbTab & text & vbCrLf)
            End SyncLock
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

    ''' <summary>
    ''' A link to the current page whose query string keeps its other values and sets the given keys.
    ''' </summary>
    Private Shared Function LinkWith(text As String, ParamArray keyValues() As String) As String
        Dim request = System.Web.HttpContext.Current.Request
        Dim query = System.Web.HttpUtility.ParseQueryString(request.Url.Query)
        For i As Integer = 0 To keyValues.Length - 1 Step 2
            query(keyValues(i)) = keyValues(i + 1)
        Next
        Return "<a href=""" & System.Web.HttpUtility.HtmlAttributeEncode(request.Path & "?" & query.ToString()) & """>" & HtmlEncode(text) & "</a>"
    End Function

    ''' <summary>
    ''' A header link that sorts group intOrderGroup by strOrderTypeId (OT + group) in the direction OA +
    ''' group (1 or 0): the column sorted now flips its direction, another starts at its default.
    ''' </summary>
    Public Shared Function SortPrepareHeaderLink(intOrderGroup As Integer, strHeading As String, strOrderTypeId As String, blnIsDefault As Boolean, blnIsDefaultAsc As Boolean) As String
        Dim request = System.Web.HttpContext.Current.Request
        Dim current As String = request.QueryString("OT" & intOrderGroup)
        Dim isSorted As Boolean = If(current Is Nothing, blnIsDefault, current = strOrderTypeId)
        Dim asc As Boolean = blnIsDefaultAsc
        If isSorted Then asc = Not CLibraryUtils.ForceBool(request.QueryString("OA" & intOrderGroup), blnIsDefaultAsc)
        Return LinkWith(strHeading, "OT" & intOrderGroup, strOrderTypeId, "OA" & intOrderGroup, If(asc, "1", "0"))
    End Function

    ''' <summary>
    ''' Page links (PN + group) around the current page, which is not a link, with previous and next
    ''' where asked. Nothing where all items fit one page.
    ''' </summary>
    Public Shared Function BuildPageString(intOrderGroup As Integer, intCurPage As Integer, intPageSize As Integer, intNumItems As Integer, blnShowPrevNext As Boolean, intNumPageNumToShow As Integer) As String
        Dim numPages As Integer = CInt(Math.Ceiling(intNumItems / intPageSize))
        If numPages <= 1 Then Return ""
        Dim key As String = "PN" & intOrderGroup
        Dim last As Integer = Math.Min(numPages, Math.Max(1, intCurPage - intNumPageNumToShow \ 2) + intNumPageNumToShow - 1)
        Dim first As Integer = Math.Max(1, last - intNumPageNumToShow + 1)
        Dim ret As New Text.StringBuilder
        If blnShowPrevNext AndAlso intCurPage > 1 Then ret.Append(LinkWith("Previous", key, CStr(intCurPage - 1)) & " ")
        For page As Integer = first To last
            ret.Append(If(page = intCurPage, "<span>" & page & "</span>", LinkWith(CStr(page), key, CStr(page))) & " ")
        Next
        If blnShowPrevNext AndAlso intCurPage < numPages Then ret.Append(LinkWith("Next", key, CStr(intCurPage + 1)))
        Return ret.ToString().Trim()
    End Function

End Class
