Imports System.IO
Imports System.Collections.ObjectModel
Imports FluentFTP
Imports Sydadex.Shared

''' <summary>
''' Wraps one FluentFTP connection built from Params. Callers construct it, call Connect, use the
''' file operations, then dispose it to disconnect. Transfers raise ExecProgress while bytes move,
''' and most operations report failure by logging and returning False rather than throwing.
''' </summary>
Public Class Client
    Implements IDisposable

    ''' <summary>
    ''' Progress is forwarded from FluentFTP's FtpProgress. FileSize is the total read before the
    ''' transfer starts, and it is -1 for a download whose remote size could not be read.
    ''' </summary>
    Public Delegate Sub ExecProgressEventHandler(ByVal Description As String, ByVal FileName As String, ByVal FileSize As Long, ByVal TransferredBytes As Long, ByVal Progress As Double)
    Public Event ExecProgress As ExecProgressEventHandler

    ''' <summary>
    ''' Connection settings that Connect copies into FtpConfig. PassiveMode picks PASV over
    ''' AutoActive, and NumRetry sets how many times a verified transfer is retried.
    ''' </summary>
    Public Structure Params
        Public Address As String
        Public Port As Integer
        Public UserName As String
        Public UserPwd As String
        Public PassiveMode As Boolean
        Public TimeOut As Integer
        Public NumRetry As Short
    End Structure

    ''' <summary>
    ''' Kept from the constructor so Connect can build the client and failure messages can name the
    ''' server address and port.
    ''' </summary>
    Private _Params As Params

    ''' <summary>
    ''' Nothing until Connect runs. Every file operation goes through this instance, so Connect must
    ''' have succeeded first.
    ''' </summary>
    Private _FtpClient As FtpClient

    ''' <summary>
    ''' Any exception, such as a missing file, is logged twice (exception detail to TranceFile, a
    ''' message to Standard) and turned into False.
    ''' </summary>
    Public Function Delete(ByVal FullFileName As String) As Boolean
        Dim Ris As Boolean = True
        Try
            _FtpClient.DeleteFile(FullFileName)
            Log.WriteLog(Log.LevelType.Logolo, Log.LoggerType.Standard, String.Format("Effettuato delete su server FTP del file '{0}'.", FullFileName), Nothing, Nothing)
        Catch Ex As Exception
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.TranceFile, Nothing, Ex, Nothing)
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.Standard, String.Format("Delete su server FTP del file '{0}' fallito.", FullFileName), Nothing, Nothing)
            Ris = False
        End Try
        Return Ris
    End Function

    Public Function FileExists(ByVal FullFileName As String) As Boolean
        Dim Path As String
        Dim Name As String

        ' A slash is looked for only when there is no backslash, so "/in/a.txt" splits into Path
        ' "/in" and Name "a.txt".
        Dim index As Integer = FullFileName.LastIndexOf("\")
        If index = -1 Then index = FullFileName.LastIndexOf("/")

        If index <> -1 Then
            Path = FullFileName.Substring(0, index)
            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Standard, String.Format("Path {0}", Path), Nothing, Nothing)

            Name = FullFileName.Substring(index + 1, FullFileName.Length - (index + 1))
            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Standard, String.Format("File {0}", Name), Nothing, Nothing)
        Else
            ' With no separator, the name is checked in the current working directory.
            Path = Nothing
            Name = FullFileName
        End If
        ' The working directory is restored afterwards, so later relative paths resolve as before.
        Dim WorkingDirectory As String = _FtpClient.GetWorkingDirectory()
        If Not String.IsNullOrEmpty(Path) Then
            _FtpClient.SetWorkingDirectory(Path)
        End If
        ' The check uses the bare name inside the target directory rather than the full path.
        Dim Ris As Boolean = _FtpClient.FileExists(Name)
        _FtpClient.SetWorkingDirectory(WorkingDirectory)
        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Standard, String.Format("FileExists su FTP {0} - {1}", FullFileName, Ris), Nothing, Nothing)
        Return Ris
    End Function

    Public Function List(ByVal Pattern As String, Optional ByVal Path As String = Nothing) As Collection(Of String)
        Dim Ris As New Collection(Of String)
        ' Shell wildcards become a regular expression, so "*.csv" becomes ".*.csv" and "?" matches
        ' any one character.
        Dim RegPattern As String = Pattern.Replace("*", ".*").Replace("?", ".")
        Try
            Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Standard, String.Format("List su FTP Path '{0}' Pattern '{1}'", Path, Pattern), Nothing, Nothing)
            ' An empty Path lists from "\".
            If String.IsNullOrEmpty(Path) Then Path = "\"
            _FtpClient.SetWorkingDirectory(Path)
            ' AllFiles asks the server for hidden entries too. Only entries of type File are kept,
            ' so directories and links are skipped.
            Dim Items As FtpListItem() = _FtpClient.GetListing("", FtpListOption.AllFiles)
            For Each Item As FtpListItem In Items
                If Item.Type = FtpObjectType.File AndAlso System.Text.RegularExpressions.Regex.IsMatch(Item.Name, RegPattern) Then
                    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Standard, String.Format("File {0} match", Item.Name), Nothing, Nothing)
                    Ris.Add(Item.Name)
                Else
                    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Standard, String.Format("File {0} not match", Item.Name), Nothing, Nothing)
                End If
            Next
        Catch Ex As Exception
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.TranceFile, Nothing, Ex, Nothing)
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.Standard, String.Format("List su FTP '{0}' fallito.", Pattern), Nothing, Nothing)
            ' On failure, any names already collected are discarded and an empty collection is
            ' returned, the same result as no matches.
            Ris = New Collection(Of String)
        End Try
        Return Ris
    End Function

    Public Function Download(ByVal FileSorg As String, ByVal FileDest As String, Optional ByVal ExistMode As FtpLocalExists = FtpLocalExists.Resume, Optional ByVal LocalFileData As Date = #1/1/1900#) As Boolean
        Log.WriteLog(Log.LevelType.Logolo, Log.LoggerType.Standard, String.Format("Download da FTP Sorgente: '{0}' Destinazione: '{1}' Sovrascrittura: '{2}'", FileSorg, FileDest, ExistMode), Nothing, Nothing)
        Try
            ' The second argument is the value returned when the server cannot report a size, so
            ' Filelen is -1 in that case.
            Dim Filelen As Long = _FtpClient.GetFileSize(FileSorg, -1L)
            Dim ProgressDelegate As New System.Action(Of FtpProgress)(Sub(Progress)
                                                                          RaiseEvent ExecProgress("Download file", FileSorg, Filelen, Progress.TransferredBytes, Progress.Progress)
                                                                      End Sub)
            ' The local path comes first, then the remote one. Resume, the default, continues a
            ' partial local file, and FtpVerify.Retry repeats the download when verification
            ' fails, up to the RetryAttempts set in Connect.
            If _FtpClient.DownloadFile(FileDest, FileSorg, ExistMode, FtpVerify.Retry, ProgressDelegate) = FtpStatus.Failed Then Return False
            ' The default 1/1/1900 means the timestamp is left as written. Any other date is
            ' stamped on the local file after a successful download.
            If LocalFileData <> #1/1/1900# Then IO.File.SetLastWriteTime(FileDest, LocalFileData)
            Return True
        Catch Ex As FluentFTP.Exceptions.FtpMissingObjectException
            Log.WriteLog(Log.LevelType.Warning, Log.LoggerType.Standard, String.Format("Download da server FTP '{0}' file NON trovato.", FileSorg), Nothing, Nothing)
            Return False
        Catch Ex As Exception
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.TranceFile, Nothing, Ex, Nothing)
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.Standard, String.Format("Download da server FTP '{0}:{1}' del file '{2}' fallito.", _Params.Address, _Params.Port, FileSorg), Nothing, Nothing)
            Return False
        End Try
    End Function

    Public Function UploadFile(ByVal SorgFullFileName As String, ByVal DestFullFileName As String, Optional ByVal ExistMode As FtpRemoteExists = FtpRemoteExists.Overwrite) As Boolean
        Try
            ' The size is read locally so the progress event can report the total. A missing
            ' source file throws here and yields False.
            Dim Filelen As Long = New FileInfo(SorgFullFileName).Length
            Dim ProgressDelegate As New System.Action(Of FtpProgress)(Sub(Progress)
                                                                          RaiseEvent ExecProgress("Upload file", SorgFullFileName, Filelen, Progress.TransferredBytes, Progress.Progress)
                                                                      End Sub)
            ' The False argument means missing remote directories are not created, so the
            ' destination folder must already exist.
            If _FtpClient.UploadFile(SorgFullFileName, DestFullFileName, ExistMode, False, FtpVerify.Retry, ProgressDelegate) = FtpStatus.Failed Then Return False
            Return True
        Catch Ex As Exception
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.Standard, String.Format("Upload su server FTP '{0}:{1}' del file '{2}' fallito.", _Params.Address, _Params.Port, SorgFullFileName), Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.TranceFile, Nothing, Ex, Nothing)
            Return False
        End Try
    End Function

    Public Function UploadFiles(ByVal Sorgente As String, ByVal Destinazione As String, Optional ByVal ExistMode As FtpRemoteExists = FtpRemoteExists.Overwrite) As Boolean
        Dim Ris As Boolean = True
        Try
            Log.WriteLog(Log.LevelType.Logolo, Log.LoggerType.Standard, String.Format("Upload su FTP Sorgente: '{0}' Destinazione: '{1}' Opzione di sovrascrittura: '{2}'", Sorgente, Destinazione, ExistMode), Nothing, Nothing)
            ' Sorgente is split into a folder and a file-name pattern, so "C:\out\*.csv" lists
            ' C:\out for *.csv.
            Dim sp() As String = IO.Directory.GetFiles(IO.Path.GetDirectoryName(Sorgente), IO.Path.GetFileName(Sorgente))
            ' Finding no matching local file counts as success.
            If sp.Length = 0 Then Return True
            Dim fs As String = Nothing
            For Each curr As String In sp
                fs = Destinazione
                ' A destination ending in a separator, such as "/in/", gets each source name
                ' appended ("/in/a.csv"). Otherwise every file is sent to that same remote name.
                If String.IsNullOrWhiteSpace(Path.GetFileName(Destinazione)) Then fs &= Path.GetFileName(curr)
                ' Uploading stops at the first failure, and files already sent stay on the server.
                If Not UploadFile(curr, fs, ExistMode) Then
                    Ris = False
                    Exit For
                End If
            Next
        Catch Ex As Exception
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.Standard, Ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.TranceFile, Nothing, Ex, Nothing)
            Ris = False
        End Try
        Return Ris
    End Function

    Public Function Connect() As Boolean
        Try
            ' TimeOut is used only as the connect timeout. Encryption is disabled, so plain FTP is
            ' used, and local files are opened with no sharing during transfers.
            Dim FtpConfig As New FtpConfig With {
                .DataConnectionType = If(_Params.PassiveMode, FtpDataConnectionType.PASV, FtpDataConnectionType.AutoActive),
                .ConnectTimeout = _Params.TimeOut,
                .RetryAttempts = _Params.NumRetry,
                .LocalFileShareOption = IO.FileShare.None,
                .EncryptionMode = FtpEncryptionMode.None
            }
            _FtpClient = New FtpClient(_Params.Address, _Params.UserName, _Params.UserPwd, _Params.Port, FtpConfig, Nothing)
            ' Success means only that this returned without throwing. Network or login errors
            ' reach the catch and give False.
            _FtpClient.Connect()
            Return True
        Catch Ex As Exception
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.Standard, Ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Errror, Log.LoggerType.TranceFile, Nothing, Ex, Nothing)
            Return False
        End Try
    End Function

    Public Sub New(ByVal Params As Params)
        ' Only stores the settings; nothing touches the network until Connect.
        _Params = Params
    End Sub

    ''' <summary>
    ''' Makes Dispose run the disconnect and release at most once.
    ''' </summary>
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _FtpClient IsNot Nothing Then
                    ' Disconnects only if still connected, then releases the client. An instance
                    ' that never connected has Nothing here and is skipped.
                    If _FtpClient.IsConnected Then _FtpClient.Disconnect()
                    _FtpClient.Dispose()
                End If
            End If
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        ' Tells the runtime that no finalization is needed after explicit disposal.
        GC.SuppressFinalize(Me)
    End Sub
End Class
