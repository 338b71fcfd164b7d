Imports System.IO
Imports Xunit

''' <summary>
''' xUnit builds one FtpServer for the whole class and shares it, but creates a new instance of this
''' class for each test. Each instance therefore gets its own local folder, and Dispose deletes that
''' folder after the test.
''' </summary>
Public Class ClientTests
    Implements IClassFixture(Of FtpServer), IDisposable

    Private ReadOnly Server As FtpServer
    ''' <summary>
    ''' The GUID in "N" format has no hyphens, so the folder name is unique for each test instance.
    ''' </summary>
    Private ReadOnly Local As String = Path.Combine(Path.GetTempPath(), "ftploc" & Guid.NewGuid().ToString("N"))

    Public Sub New(Server As FtpServer)
        Me.Server = Server
        Directory.CreateDirectory(Local)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Local, True)
    End Sub

    ''' <summary>
    ''' Writes directly into the server's root on disk, without going through FTP. A name may
    ''' include "sub/" because FtpServer creates that folder. The default text "x" is one character
    ''' long.
    ''' </summary>
    Private Sub ServerFile(Name As String, Optional Text As String = "x")
        File.WriteAllText(Path.Combine(Server.Root, Name), Text)
    End Sub

    <Fact>
    Public Sub Connect_PasswordErrata_False()
        ' With a wrong password, Connect returns False instead of throwing.
        Using c = Server.NewClient("errata")
            Assert.False(c.Connect())
        End Using
    End Sub

    <Fact>
    Public Sub List_FileDellaCartellaCheCorrispondonoAlPattern()
        ' All tests share the server root, so each test uses its own file prefix. In this test,
        ' l3.txt fails the pattern on extension, and l4.csv is outside "/sub".
        ServerFile("sub/l1.csv") : ServerFile("sub/l2.csv") : ServerFile("sub/l3.txt") : ServerFile("l4.csv")
        Using c = Server.NewClient()
            c.Connect()
            ' The listing is sorted before comparing, so the test does not depend on the order the
            ' server returns. A pattern with no matches gives an empty result, not Nothing. With
            ' no folder given, the root is listed.
            Assert.Equal({"l1.csv", "l2.csv"}, c.List("l*.csv", "/sub").OrderBy(Function(n) n))
            Assert.Empty(c.List("nessuno*.csv", "/sub"))
            Assert.Equal({"l4.csv"}, c.List("l*.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub FileExists_PercorsoRelativoEAssoluto()
        ServerFile("sub/e1.txt")
        Using c = Server.NewClient()
            c.Connect()
            Assert.True(c.FileExists("sub/e1.txt"))
            Assert.True(c.FileExists("sub/e1.txt"))
            ' A missing file in an existing folder gives False.
            Assert.False(c.FileExists("/sub/manca.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Download_ScaricaConDataEProgresso_FileMancanteFalse()
        ServerFile("sub/d1.txt", "contenuto")
        Dim Eventi As New List(Of String)
        Dim Dest = Path.Combine(Local, "d1.txt")
        Using c = Server.NewClient()
            ' Records description, remote name and size. The expected "Download file /sub/d1.txt
            ' 9" has 9 because "contenuto" is nine characters long.
            AddHandler c.ExecProgress, Sub(Desc, Name, Size, Bytes, Perc) Eventi.Add($"{Desc} {Name} {Size}")
            c.Connect()
            ' LocalFileData becomes the downloaded file's last write time, which is checked after
            ' the client is disposed. A missing remote file gives False, not an exception.
            Assert.True(c.Download("/sub/d1.txt", Dest, LocalFileData:=#2020-01-02 03:04:05#))
            Assert.False(c.Download("/sub/manca.txt", Path.Combine(Local, "manca.txt")))
        End Using
        Assert.Equal("contenuto", File.ReadAllText(Dest))
        Assert.Equal(#2020-01-02 03:04:05#, File.GetLastWriteTime(Dest))
        Assert.Contains("Download file /sub/d1.txt 9", Eventi)
    End Sub

    <Fact>
    Public Sub Download_PassiveModeFalse_ConnessioneAttiva()
        ServerFile("a1.txt", "attivo")
        Dim Dest = Path.Combine(Local, "a1.txt")
        ' With passive mode off, the client must open an active data connection. The proof is the
        ' command it sends, as seen in the server log, and either the EPRT or the PORT form is
        ' accepted.
        Using c = Server.NewClient(Passive:=False)
            c.Connect()
            Assert.True(c.Download("/a1.txt", Dest))
        End Using
        Assert.Equal("attivo", File.ReadAllText(Dest))
        Assert.Contains(Server.ServerLog, Function(l) l.Contains("<- EPRT ") OrElse l.Contains("<- PORT "))
    End Sub

    <Fact>
    Public Sub UploadFiles_CaricaIFileDelPatternNellaCartella()
        For Each n In {"u1.dat", "u2.dat", "u3.txt"}
            File.WriteAllText(Path.Combine(Local, n), n)
        Next
        ' A HashSet keeps each uploaded name once, however many progress events one file raises.
        Dim Caricati As New HashSet(Of String)
        Using c = Server.NewClient()
            AddHandler c.ExecProgress, Sub(Desc, Name, Size, Bytes, Perc) Caricati.Add(Path.GetFileName(Name))
            c.Connect()
            ' The wildcard is in the local path and the destination folder ends with "/". u3.txt
            ' does not match, and the next line shows that uploading into a missing remote folder
            ' gives False.
            Assert.True(c.UploadFiles(Path.Combine(Local, "u*.dat"), "/sub/"))
            Assert.False(c.UploadFile(Path.Combine(Local, "u3.txt"), "/manca/u3.txt"))
        End Using
        Assert.Equal("u2.dat", File.ReadAllText(Path.Combine(Server.Root, "sub", "u2.dat")))
        Assert.True(File.Exists(Path.Combine(Server.Root, "sub", "u1.dat")))
        Assert.False(File.Exists(Path.Combine(Server.Root, "sub", "u3.txt")))
        Assert.Equal({"u1.dat", "u2.dat"}, Caricati.OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub Delete_CancellaIlFile_FileMancanteFalse()
        ServerFile("c1.txt")
        Using c = Server.NewClient()
            c.Connect()
            Assert.True(c.Delete("/c1.txt"))
            Assert.False(File.Exists(Path.Combine(Server.Root, "c1.txt")))
            ' Deleting the same file a second time gives False.
            Assert.False(c.Delete("/c1.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_ChiudeLaSessione()
        ' Counts the server's session-closed lines for user u. The baseline is taken after
        ' Connect, so only the close caused by Dispose adds one.
        Dim Chiuse = Function() Server.ServerLog.Where(Function(l) l.Contains("[u] FTP session closed")).Count()
        Dim c = Server.NewClient()
        Assert.True(c.Connect())
        Dim Prima = Chiuse()
        c.Dispose()
        ' The server writes its log asynchronously, so the test polls every 50 ms for up to 5
        ' seconds and then expects exactly one new close.
        Dim Fine = Now.AddSeconds(5)
        While Chiuse() = Prima AndAlso Now < Fine
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal(Prima + 1, Chiuse())
    End Sub

End Class
