Imports System.Configuration

Public Class UtilsTests

    ''' <summary>
    ''' xUnit builds a fresh instance of the class for every test, so this constructor makes sure
    ''' the test configuration is in place before each test runs.
    ''' </summary>
    Public Sub New()
        CTestConfig.Ensure()
    End Sub

    ''' <summary>
    ''' Reads the whole of today's log file from the configured LogFolder, using the
    ''' log_yyyy-MM-dd.txt name that CUtils.LogMessage is expected to write to.
    ''' </summary>
    Friend Shared Function TodaysLog() As String
        Return File.ReadAllText(Path.Combine(ConfigurationManager.AppSettings("LogFolder"), "log_" & Date.Now.ToString("yyyy-MM-dd") & ".txt"))
    End Function

    <Fact>
    Public Sub StatsCountHitsAndKeepTheRunningAverage()
        Dim stats As New CStats()
        ' Stats start disabled, so this call records nothing, as the Empty check shows.
        stats.AddStat("spIgnored", 5)
        Assert.Empty(stats)
        stats.EnableStats = True
        ' Turning stats on starts a time window of about 20 minutes.
        Assert.InRange(stats.ExpiresInMinutes, 20, 21)
        stats.AddStat("spA", 100)
        stats.AddStat("spA", 200)
        stats.AddStat("spA")
        stats.AddStat("spB", 300)
        Assert.Equal(3, stats("spA").NumHits)
        ' The call with no time counts a hit but stays out of the average, so the average is (100
        ' + 200) / 2 = 150.
        Assert.Equal(150.0, stats("spA").AvgTime)
        Dim html = stats.ToHTML()
        Assert.Contains("<td>spA</td>", html)
        Assert.Contains("<td>3</td><td>150</td>", html)
        ' The total time is hits times average per procedure: 3 × 150 + 1 × 300 = 750.
        Assert.Contains("Total Hits: 4, Total time taken: 750", html)
        stats.TimeLimitMinutes = 5
        ' Setting a new limit moves the expiry to about five minutes from now.
        Assert.InRange(stats.ExpiresInMinutes, 5, 6)
    End Sub

    <Fact>
    Public Sub StatsPastTheirTimeLimitTurnOffAndMailTheReport()
        ' Catches the report mail on the port named in the configuration.
        Using smtp As New CTestSmtpServer(CInt(ConfigurationManager.AppSettings("SMTPPort")))
            Dim stats As New CStats() With {.EnableStats = True}
            stats.AddStat("spReport", 40)
            ' A negative limit puts the expiry in the past, so the next AddStat finds the window
            ' over.
            stats.TimeLimitMinutes = -1
            ' This late call turns stats off, clears them and mails the report before it is
            ' recorded, which is why spLate is missing from the mail.
            stats.AddStat("spLate", 10)
            Assert.False(stats.EnableStats)
            Assert.Empty(stats)
            Dim mail = Assert.Single(smtp.Messages)
            Assert.Contains("From: it@welravia.test", mail)
            Assert.Contains("To: it@welravia.test", mail)
            Assert.Contains("Subject: WelraviaTests - STATS", mail)
            Assert.Contains("<td>spReport</td>", mail)
            Assert.DoesNotContain("spLate", mail)
        End Using
    End Sub

    <Fact>
    Public Sub PrivateCacheKeepsEachThreadsTransaction()
        ' The flag is shared across tests, so the Finally block turns it off again even when the
        ' assert fails.
        CDataCommon.UsePrivateCacheManager = True
        Try
            Dim wrong As Integer = 0
            ' Rounds of threads that start at once, each setting and reading its own transaction.
            For round = 1 To 5
                ' Each thread waits on this event, which releases all 100 at once so that their
                ' calls overlap.
                Dim start As New ManualResetEvent(False)
                Dim threads = Enumerable.Range(0, 100).Select(Function(i) New Thread(
                    Sub()
                        Dim own As New CConnectionTx()
                        start.WaitOne()
                        For n = 1 To 100
                            Try
                                CDataCommon.SetExistingConnectionTx(own)
                                ' Each thread must read back its own object; a mismatch or an
                                ' exception adds to the count of wrong results.
                                If CDataCommon.GetExistingConnectionTx() IsNot own Then Interlocked.Increment(wrong)
                            Catch ex As Exception
                                Interlocked.Increment(wrong)
                            End Try
                        Next
                    End Sub)).ToList()
                threads.ForEach(Sub(t) t.Start())
                start.Set()
                threads.ForEach(Sub(t) t.Join())
            Next
            Assert.Equal(0, wrong)
        Finally
            CDataCommon.UsePrivateCacheManager = False
        End Try
    End Sub

    <Fact>
    Public Sub PageMessagesEncodeOnAddAndListTheirTexts()
        Dim messages As New CPageMessages()
        Dim first As New cPageMessage("<b>Saved</b>", cPageMessageType.Message)
        messages.Add(first)
        messages.Add(New cPageMessage("Tom & Jerry", cPageMessageType.UserError))
        Assert.Equal("&lt;b&gt;Saved&lt;/b&gt;", first.Message)
        ' Text is HTML-encoded as it is added, and ToString ends each message with a newline.
        Assert.Equal("&lt;b&gt;Saved&lt;/b&gt;" & Environment.NewLine & "Tom &amp; Jerry" & Environment.NewLine, messages.ToString())
        ' Removal goes by instance and not by text, so a new message with the same encoded text is
        ' not found and throws.
        Assert.Throws(Of ArgumentException)(Sub() messages.Remove(New cPageMessage("&lt;b&gt;Saved&lt;/b&gt;", cPageMessageType.Message)))
        Assert.Equal(2, messages.Count)
        messages.Remove(first)
        Assert.Equal("Tom &amp; Jerry" & Environment.NewLine, messages.ToString())
    End Sub

    <Fact>
    Public Sub LogMessageWritesEachFormOnItsOwnLine()
        ' The unique marker picks this test's lines out of the shared daily log.
        Dim marker = Guid.NewGuid().ToString("N")
        CUtils.LogMessage("plain " & marker, enLogLevel.Message)
        CUtils.LogMessage("title " & marker, New InvalidOperationException("boom"), enLogLevel.ErrorCondition)
        CUtils.LogMessage("details " & marker, "line1" & vbCrLf & "line2", enLogLevel.SQLQUeryPerformance)
        Dim lines = TodaysLog().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains(marker)).ToArray()
        Assert.Equal(3, lines.Length)
        ' Each entry is a timestamp, a tab, the level name, a tab and the message.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\tMessage\tplain " & marker & "$", lines(0))
        Assert.Contains(vbTab & "ErrorCondition" & vbTab & "title " & marker & ": System.InvalidOperationException: boom", lines(1))
        ' Line breaks in the details become <br/>, so the entry stays on one line.
        Assert.EndsWith(vbTab & "SQLQUeryPerformance" & vbTab & "details " & marker & ": line1<br/>line2", lines(2))
        Parallel.For(0, 16, Sub(t)
                                For i As Integer = 1 To 100
                                    CUtils.LogMessage("thread " & marker, enLogLevel.Message)
                                Next
                            End Sub)
        ' 16 workers × 100 calls must give 1600 whole lines, so concurrent writes must not
        ' interleave or get lost.
        Assert.Equal(1600, TodaysLog().Split({vbCrLf}, StringSplitOptions.None).Count(Function(l) l.EndsWith("thread " & marker)))
    End Sub

    <Fact>
    Public Sub CookieAwareWebClientSendsBackCookiesAndTheReferer()
        Dim seen As New List(Of String)
        Using server As New CTestHttpServer(Sub(context)
                                                ' Stores the Cookie and Referer headers of each
                                                ' request, so a request with neither shows as "|".
                                                seen.Add(context.Request.Headers("Cookie") & "|" & context.Request.Headers("Referer"))
                                                If context.Request.Url.AbsolutePath = "/login" Then context.Response.AppendHeader("Set-Cookie", "sid=abc123; Path=/")
                                            End Sub)
            Using client As New CookieAwareWebClient()
                client.DownloadString(server.Root & "login")
                client.DownloadString(server.Root & "home")
            End Using
            ' The second request must send back the cookie set by /login and name the previous URL
            ' as its Referer.
            Assert.Equal({"|", "sid=abc123|" & server.Root & "login"}, seen)
        End Using
    End Sub
End Class
