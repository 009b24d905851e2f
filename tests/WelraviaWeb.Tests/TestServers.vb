Imports System.Configuration
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Mono's System.Web, once loaded in the AppDomain where xunit runs the tests, swaps in its web
''' configuration system, which finds no App.config outside a web host. The tests load it first and
''' put the client configuration system back, so that ConfigurationManager reads App.config again.
''' </summary>
Public Class CTestConfig
    Private Shared _done As Boolean

    Public Shared Sub Ensure()
        If _done Then Return
        _done = True
        System.Web.HttpUtility.HtmlEncode("")
        Dim client = GetType(ConfigurationManager).Assembly.GetType("System.Configuration.ClientConfigurationSystem")
        GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Activator.CreateInstance(client, True))
    End Sub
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
