' Keeps per-key hit counts and running average times for a limited window, then mails an HTML
' summary. CStats is a dictionary from key to CStat, and AddStat updates entries under a lock
' while EnableStats is on. The first AddStat after TimeLimitMinutes minute boundaries since
' EnableStats was last set turns counting off, sends the report and clears the entries.
' CDataCommonV2 passes stored procedure names and elapsed TimeSpan ticks, so for that caller
' averages and totals are in ticks.
Imports System.Configuration
Imports Welravia.Library.Utils
Public Class CStat
    Public NumHits As Long = 0
    Public DateLastHit As Nullable(Of DateTime) = Nothing
    Public DateAdded As Nullable(Of DateTime) = Nothing

    ''' <summary>
    ''' Running average, updated only by calls that pass a non-negative time.
    ''' </summary>
    Public AvgTime As Double = 0
End Class
Public Class CStats
    Inherits Generic.Dictionary(Of String, CStat)

    Private _EnableStats As Boolean = False
    Public Property EnableStats As Boolean
        Get
            Return _EnableStats
        End Get
        Set(value As Boolean)
            _EnableStats = value
            _EnableChangeDate = Date.Now
        End Set
    End Property

    Private _EnableChangeDate As Date = Date.Now
    Public TimeLimitMinutes As Integer = 60 'we don't log more than 60 minutes of misleading stats

    Public ReadOnly Property ExpiresInMinutes As Long
        Get
            ' Example: with a limit of 20 and 5 minute boundaries since the last change, this
            ' gives 16; it goes negative if the window passes with no AddStat call to end it.
            Return TimeLimitMinutes + 1 - Math.Abs(DateDiff(Microsoft.VisualBasic.DateInterval.Minute, _EnableChangeDate, Date.Now))
        End Get
    End Property

    Public Sub New()
        Try
            ' CDataCommonV2 overwrites this with its own session length plus 2.
            TimeLimitMinutes = CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("CacheCollectionTimeLimitMinutes"), 20)
        Catch ex As Exception
            'nothing can be done
        End Try
    End Sub

    Public Sub AddStat(key As String, timeTaken As Long)

        Try
            ' Requests add at the same time, so each takes its turn with the dictionary.
            SyncLock Me
                If EnableStats = False Then Return
                ' Setting the field rather than the property leaves the change date untouched.
                If Math.Abs(DateDiff(Microsoft.VisualBasic.DateInterval.Minute, _EnableChangeDate, Date.Now)) > TimeLimitMinutes Then
                    _EnableStats = False
                    SendEmailReport()
                    ' SyncLock is re-entrant, so Reset's own lock on Me succeeds on this same
                    ' thread without blocking.
                    Reset()
                    Return
                End If

                If Me.ContainsKey(key) = False Then
                    Me.Add(key, New CStat With {.DateAdded = Date.Now})
                End If

                With Me(key)
                    .DateLastHit = Date.Now
                    .NumHits += 1

                    ' Example: an average of 100 after one hit and a new time of 300 give (100 × 1
                    ' + 300) / 2 = 200. A negative time, as from the one-argument overload, counts
                    ' the hit but leaves the average unchanged.
                    If timeTaken >= 0 Then .AvgTime = (.AvgTime * (.NumHits - 1.0F) + timeTaken) / .NumHits
                End With
            End SyncLock
        Catch ex As Exception
            'can't do much.not critical
        End Try
    End Sub

    Public Sub AddStat(key As String)
        AddStat(key, -1)
    End Sub

    Public Sub Reset()

        SyncLock Me
            Me.Clear()
        End SyncLock
    End Sub

    Public Sub SendEmailReport()
        Try
            Dim body As String = "Date generated: " & Date.Now & "<br/><br/>" & ToHTML()
            Dim appName As String = CLibraryUtils.ForceString(ConfigurationManager.AppSettings("AppName"), "NO APP NAME")
            ' The report is sent to and from the same configured address, and any failure while
            ' building or sending it is swallowed.
            Dim ItEMail As String = CLibraryUtils.ForceString(ConfigurationManager.AppSettings("ITEmail"), "it@company.example")

            CUtils.SendEmail(ItEMail, ItEMail, "", appName & " - STATS", body, True, Nothing, "")
        Catch ex As Exception
            'nothing can be done
        End Try
    End Sub

    Public Function ToHTML() As String
        Dim ret As New Text.StringBuilder
        ret.AppendLine("<table border='1' cellpadding='4' cellspacing='0'>")
        ret.AppendLine("<tr><th>Key</th><th>Added on</th><th>Last hit</th><th>Num hits</th><th>Avg. Time</th></tr>")
        Dim totalHit As Long
        Dim totaltime As Double
        For Each stat In Me
            ret.Append("<tr>")
            ret.Append("<td>" & stat.Key & "</td>")
            ret.Append("<td>" & stat.Value.DateAdded & "</td>")
            ret.Append("<td>" & stat.Value.DateLastHit & "</td>")
            ret.Append("<td>" & stat.Value.NumHits & "</td>")
            ' Rounds to a whole number with group separators.
            ret.Append("<td>" & Format(stat.Value.AvgTime, "###,##0") & "</td>")
            ret.Append("</tr>")

            totalHit += stat.Value.NumHits
            ' Total time is rebuilt from each key's average times its hit count.
            totaltime += stat.Value.AvgTime * stat.Value.NumHits
        Next
        ret.AppendLine("</table>")
        ret.AppendLine("Total Hits: " & totalHit & ", Total time taken: " & Format(totaltime, "###,##0"))
        Return ret.ToString
    End Function
End Class
