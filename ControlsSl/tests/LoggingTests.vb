''' <summary>
''' Tests LogAndReportError against a loopback HTTP endpoint named by the IXMENEX_ERROR_URL
''' environment variable, and measures the local log file's size before and after each call. One
''' test listens on a free port, reads the posted body on a background task and expects both report
''' text and log growth. The other points the variable at a port nobody listens on and expects a
''' WebException with an unchanged log.
''' </summary>
Public Class LoggingTests
    Private ReadOnly _logFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Ixmenex", "Logs", "ControlsSl.log")

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the OS pick an unused port, which is read and then released for the test to
        ' bind or leave empty.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Function LogLength() As Long
        ' A missing log counts as length 0, so a first write still shows growth.
        Return If(File.Exists(_logFile), New FileInfo(_logFile).Length, 0)
    End Function

    <Fact>
    Public Sub LogAndReportErrorSendsAndLogs()
        Dim url = $"http://127.0.0.1:{FreePort()}/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Environment.SetEnvironmentVariable("IXMENEX_ERROR_URL", url)
        Dim before = LogLength()
        ' GetContext blocks until one request arrives, so it waits on another task while the test
        ' thread sends the report.
        Dim received = Task.Run(Function()
                                    Dim context = listener.GetContext()
                                    Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
                                    context.Response.Close()
                                    Return body
                                End Function)

        LogAndReportError("LoggingTests", New InvalidOperationException("broken job"), New List(Of String) From {"extra line"})

        Dim report = received.Result
        listener.Stop()
        Assert.Contains("System.InvalidOperationException: broken job", report)
        Assert.Contains("extra line", report)
        Assert.True(LogLength() > before)
    End Sub

    <Fact>
    Public Sub FailedSendThrowsAndLogsNothing()
        Environment.SetEnvironmentVariable("IXMENEX_ERROR_URL", $"http://127.0.0.1:{FreePort()}/")
        Dim before = LogLength()

        ' The port was released by FreePort and left unbound, so the send fails.
        Assert.ThrowsAny(Of WebException)(Sub() LogAndReportError("LoggingTests", New Exception("unsent")))

        Assert.Equal(before, LogLength())
    End Sub
End Class
