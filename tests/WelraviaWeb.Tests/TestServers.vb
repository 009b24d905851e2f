Imports System.Configuration
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Mono's System.Web, once loaded in the AppDomain where xunit runs the tests, swaps in its web
''' configuration system, which finds no App.config outside a web host. The tests load it first, as an
''' application at "/" in the output folder, then read App.config themselves, where a test may also
''' change an app setting.
''' </summary>
Public Class CTestConfig
    Implements Internal.IInternalConfigSystem

    Private Shared _config As Configuration
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub Ensure()
        SyncLock _lock
            If _config IsNot Nothing Then Return
            AppDomain.CurrentDomain.SetData(".appVPath", "/")
            AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
            System.Web.HttpUtility.HtmlEncode("")
            _config = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}, ConfigurationUserLevel.None)
            GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, New CTestConfig())
        End SyncLock
    End Sub

    Public Function GetSection(configKey As String) As Object Implements Internal.IInternalConfigSystem.GetSection
        If configKey <> "appSettings" Then Return _config.GetSection(configKey)
        Dim settings As New Specialized.NameValueCollection()
        SyncLock _lock
            For Each item As KeyValueConfigurationElement In _config.AppSettings.Settings
                settings(item.Key) = item.Value
            Next
        End SyncLock
        Return settings
    End Function

    Public Sub RefreshConfig(sectionName As String) Implements Internal.IInternalConfigSystem.RefreshConfig
    End Sub

    Public ReadOnly Property SupportsUserConfig As Boolean Implements Internal.IInternalConfigSystem.SupportsUserConfig
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Sets (or, with Nothing, removes) an app setting for the test that needs another value.
    ''' </summary>
    Public Shared Sub SetAppSetting(key As String, value As String)
        Ensure()
        SyncLock _lock
            _config.AppSettings.Settings.Remove(key)
            If value IsNot Nothing Then _config.AppSettings.Settings.Add(key, value)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Makes HttpContext.Current a request of the test's own for page?query, with a user agent and,
    ''' where asked, a session.
    ''' </summary>
    Public Shared Function NewContext(page As String, query As String, Optional userAgent As String = Nothing, Optional withSession As Boolean = False) As HttpContext
        Ensure()
        Dim context As New HttpContext(New CTestWorkerRequest(page, query, userAgent))
        If withSession Then
            SessionState.SessionStateUtility.AddHttpSessionStateToContext(context, New SessionState.HttpSessionStateContainer("test", New SessionState.SessionStateItemCollection(),
                New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False))
        End If
        HttpContext.Current = context
        Return context
    End Function
End Class

Public Class CTestWorkerRequest
    Inherits Hosting.SimpleWorkerRequest

    Private ReadOnly _userAgent As String

    Public Sub New(page As String, query As String, userAgent As String)
        MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, page, query, New StringWriter())
        _userAgent = userAgent
    End Sub

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        If index = HeaderUserAgent Then Return _userAgent
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function MapPath(virtualPath As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
    End Function
End Class

''' <summary>
''' A small SMTP server on 127.0.0.1 for the tests: answers each command and keeps each message's DATA.
''' </summary>
Public Class CTestSmtpServer
    Implements IDisposable

    Private ReadOnly _listener As TcpListener
    Public ReadOnly Messages As New List(Of String)

    Public Sub New(port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Using client = _listener.AcceptTcpClient()
                    Dim reader As New StreamReader(client.GetStream())
                    Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Dim data As Text.StringBuilder = Nothing
                    writer.WriteLine("220 localhost")
                    Do
                        Dim line = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        If data IsNot Nothing Then
                            If line = "." Then
                                SyncLock Messages
                                    Messages.Add(data.ToString())
                                End SyncLock
                                data = Nothing
                                writer.WriteLine("250 OK")
                            Else
                                data.AppendLine(line)
                            End If
                        ElseIf line.StartsWith("DATA") Then
                            data = New Text.StringBuilder()
                            writer.WriteLine("354 Go on")
                        ElseIf line.StartsWith("QUIT") Then
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Else
                            writer.WriteLine("250 OK")
                        End If
                    Loop
                End Using
            Loop
        Catch ex As Exception
            'stopped
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
End Class

''' <summary>
''' An HTTP listener on a free port of 127.0.0.1 that hands each request to the test's handler.
''' </summary>
Public Class CTestHttpServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Root As String

    Public Sub New(handler As Action(Of HttpListenerContext))
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Root = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        _listener.Prefixes.Add(Root)
        _listener.Start()
        Dim worker As New Thread(Sub()
                                     Try
                                         Do
                                             Dim context = _listener.GetContext()
                                             handler(context)
                                             context.Response.Close()
                                         Loop
                                     Catch ex As Exception
                                         'stopped
                                     End Try
                                 End Sub) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
End Class
