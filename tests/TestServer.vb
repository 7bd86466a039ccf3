Imports System.Net

''' <summary>
''' Serves fixed texts at their paths on 127.0.0.1; any other path answers 404.
''' </summary>
Public Class TestServer
    Implements IDisposable

    Private ReadOnly m_listener As New HttpListener
    Private ReadOnly m_files As Dictionary(Of String, String)
    Public ReadOnly BaseUrl As String

    Public Sub New(files As Dictionary(Of String, String))
        m_files = files
        ' Binding to port 0 lets the system choose a free port, which is read and released before
        ' HttpListener takes it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        BaseUrl = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
        probe.Stop()
        m_listener.Prefixes.Add(BaseUrl)
        m_listener.Start()
        ' A background thread does not keep the test process alive.
        Dim serving As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Sub Serve()
        Try
            While m_listener.IsListening
                ' GetContext blocks until a request arrives; once Dispose closes the listener it
                ' throws, the catch below ends the thread.
                Dim context As HttpListenerContext = m_listener.GetContext()
                Dim content As String = Nothing
                ' Keys are matched against the path alone, so they must start with a slash and any
                ' query string is ignored.
                If m_files.TryGetValue(context.Request.Url.AbsolutePath, content) Then
                    Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(content)
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                Else
                    context.Response.StatusCode = 404
                End If
                ' Closing the response sends it; a 404 goes out with no body.
                context.Response.Close()
            End While
        Catch ex As Exception
            ' The listener was closed.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Close()
    End Sub
End Class
