Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A plain HTTP listener on 127.0.0.1 and a free port for the tests that go through the project's
''' HTTP clients; each request is answered by the given handler, one at a time.
''' </summary>
Public NotInheritable Class LocalHttpServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _loop As Task
    Public ReadOnly Property BaseUrl As String

    Public Sub New(handler As Action(Of HttpListenerContext))
        Dim port As Integer
        Using probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
        End Using
        BaseUrl = $"http://127.0.0.1:{port}"
        _listener.Prefixes.Add(BaseUrl & "/")
        _listener.Start()
        _loop = Task.Run(
            Sub()
                While _listener.IsListening
                    Dim ctx As HttpListenerContext
                    Try
                        ctx = _listener.GetContext()
                    Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                        Exit While
                    End Try
                    handler(ctx)
                    ctx.Response.Close()
                End While
            End Sub)
    End Sub

    Public Shared Sub Reply(ctx As HttpListenerContext, body As String)
        Dim bytes = Text.Encoding.UTF8.GetBytes(body)
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
        _loop.Wait(TimeSpan.FromSeconds(5))
    End Sub
End Class
