Imports System.IO
Imports System.Net

''' <summary>Server FTP di prova (pyftpdlib di Debian) su 127.0.0.1, porta libera, cartella temporanea, utente u/p.</summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' One root per fixture, shared by every test of the class using it. The "sub" folder inside it
    ''' is created by the constructor.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ftp" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Public ReadOnly ServerLog As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly Server As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "sub"))
        ' Port 0 makes the OS choose a free port. The listener is stopped so that pyftpdlib can
        ' bind to that port.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ' pyftpdlib serves Root with write permission (-w) for user u, password p. The -D option
        ' gives the log lines on standard error that tests search in ServerLog. Standard output is
        ' read but not kept.
        Server = New Process With {.StartInfo = New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {Port} -d ""{Root}"" -u u -P p -w -D") With {
            .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}}
        AddHandler Server.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then ServerLog.Enqueue(e.Data)
        Server.Start()
        Server.BeginErrorReadLine()
        Server.BeginOutputReadLine()
        ' Waits up to 100 × 100 ms = 10 s for the port to accept a TCP connection. If it never
        ' does, the constructor simply returns.
        For i = 1 To 100
            Try
                Using c As New Sockets.TcpClient("127.0.0.1", Port)
                    Exit For
                End Using
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Pwd and Passive are the only settings tests vary. The 5000 timeout and single retry keep
    ''' failing cases short.
    ''' </summary>
    Public Function NewClient(Optional Pwd As String = "p", Optional Passive As Boolean = True) As Sydadex.FTP.Client
        Return New Sydadex.FTP.Client(New Sydadex.FTP.Client.Params With {
            .Address = "127.0.0.1", .Port = Port, .UserName = "u", .UserPwd = Pwd, .PassiveMode = Passive, .TimeOut = 5000, .NumRetry = 1})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server process is stopped before Root is deleted.
        If Not Server.HasExited Then Server.Kill()
        Server.WaitForExit(5000)
        Directory.Delete(Root, True)
    End Sub

End Class
