' Stand-in for the update server that Main.GetLatestVersion asks on duty. It answers
' GET /getLatestVersion.php?program=NAME from a versions file of NAME=VERSION lines with
' {"latest_version":"VERSION"}, and 404 for a program the file does not list.
' Usage: UpdateServer.exe VERSIONS_FILE PORT (it listens on 127.0.0.1 only).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Module UpdateServer
    Public Sub Main(args As String())
        Start(args(0), Integer.Parse(args(1)))
        Console.WriteLine("[update-server] listening on http://127.0.0.1:" & args(1) & " with " & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Serves the versions file on a background thread until the listener is stopped.</summary>
    Public Function Start(versionsFile As String, port As Integer) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim serve As New Thread(Sub()
                                    While listener.IsListening
                                        Try
                                            Answer(listener.GetContext(), versionsFile)
                                        Catch ex As Exception When Not listener.IsListening
                                        End Try
                                    End While
                                End Sub) With {.IsBackground = True}
        serve.Start()
        Return listener
    End Function

    Private Sub Answer(context As HttpListenerContext, versionsFile As String)
        Dim program = context.Request.QueryString("program")
        Dim version = File.ReadAllLines(versionsFile).
            Select(Function(line) line.Split({"="c}, 2)).
            Where(Function(parts) parts.Length = 2 AndAlso parts(0).Trim() = program).
            Select(Function(parts) parts(1).Trim()).FirstOrDefault()
        If context.Request.Url.AbsolutePath <> "/getLatestVersion.php" OrElse version Is Nothing Then
            context.Response.StatusCode = 404
        Else
            Dim body = Encoding.UTF8.GetBytes("{""latest_version"":""" & version & """}")
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(body, 0, body.Length)
        End If
        Console.WriteLine("[update-server] " & context.Request.Url.PathAndQuery & " -> " & context.Response.StatusCode)
        context.Response.Close()
    End Sub
End Module
