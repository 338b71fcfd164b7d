Namespace [Shared]

    ''' <summary>
    ''' Log applicativo: una riga per messaggio nel file Log\Sydadex_yyyyMMdd.log sotto la cartella
    ''' dell'applicazione (e sulla console per i logger Console e All). Non solleva mai eccezioni.
    ''' </summary>
    Public Class Log

        Public Enum LevelType
            ' Debug: tracce di dettaglio (record letti, inizio/fine metodo); i file usano questi nomi per lo stesso livello
            Debug = 0
            DebugInfo = 0
            DebugInfos = 0
            Detail = 0
            Verbose = 0
            Trace = 0
            Notification = 0
            Notes = 0
            ' Info: avanzamento normale (inizio/fine importazione, stato); Logolo (005) è Info scritto male
            Info = 1
            Information = 1
            Logolo = 1
            Notice = 1
            Status = 1
            Success = 1
            Application = 1
            WorkflowMessages = 1
            DBG_INFO = 1
            ' Warning: record scartati, dati non conformi
            Warning = 2
            Warnings = 2
            DBG_WARN = 2
            ' Error: errori ed eccezioni; Errror (005) è Error scritto male
            [Error] = 3
            Errror = 3
            Errors = 3
            Err = 3
            ERRORE = 3
            ERROR_ = 3
            ' Critical: errori che fermano l'elaborazione
            Critical = 4
            DBG_FATAL = 4
        End Enum

        Public Enum LoggerType
            ' File: il log dei messaggi dell'applicazione; ogni file chiama così il suo logger principale
            File = 0
            FileLog = 0
            FileText = 0
            Text = 0
            Log = 0
            AppLog = 0
            Standard = 0
            [Default] = 0
            None = 0
            Folder = 0
            DESK = 0
            Sistema = 0
            System = 0
            Sydadex = 0
            Generale = 0
            Application = 0
            Source = 0
            Label = 0
            Business = 0
            ImportDati = 0
            ' Exception: il log delle eccezioni (Message Nothing, Ex valorizzata); TranceFile (005) è TraceFile scritto male
            Exception = 1
            ErrorException = 1
            ErrLogFile = 1
            Attach = 1
            TranceFile = 1
            Debug = 1
            ' Event: il log degli eventi
            [Event] = 2
            Events = 2
            EventLog = 2
            EVENT_LOG = 2
            MGR_EVENT = 2
            ' Database: le chiamate al database (stored procedure e parametri)
            Database = 3
            DB = 3
            StdDebug = 3
            Console = 4
            All = 5
        End Enum

        Private Shared ReadOnly LevelNames As String() = {"DEBUG", "INFO", "WARN", "ERROR", "FATAL"}
        Private Shared ReadOnly Lock As New Object
        <ThreadStatic> Private Shared MDC As Dictionary(Of String, String)

        ''' <summary>Valore di contesto (es. PuntoVendita) riportato nelle righe successive del thread.</summary>
        Public Shared Sub MDCSet(Key As String, Value As String)
            If MDC Is Nothing Then MDC = New Dictionary(Of String, String)
            MDC(Key) = Value
        End Sub

        Public Shared Sub WriteLog(Optional Level As LevelType = LevelType.Info, Optional Logger As LoggerType = LoggerType.File,
                                   Optional Message As String = Nothing, Optional Ex As Exception = Nothing, Optional Extra As Object = Nothing)
            Try
                Dim sb As New Text.StringBuilder(Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                sb.Append(" ").Append(LevelNames(CInt(Level)))
                If MDC IsNot Nothing Then
                    For Each kv In MDC
                        sb.Append(" [").Append(kv.Value).Append("]")
                    Next
                End If
                If Not String.IsNullOrEmpty(Message) Then sb.Append(" ").Append(Message)
                If Extra IsNot Nothing Then sb.Append(" ").Append(Extra.ToString())
                If Ex IsNot Nothing Then sb.Append(" ").Append(Ex.ToString())
                Dim Line = sb.ToString()
                If Logger = LoggerType.Console OrElse Logger = LoggerType.All Then Console.WriteLine(Line)
                Dim Folder = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
                SyncLock Lock
                    IO.Directory.CreateDirectory(Folder)
                    IO.File.AppendAllText(IO.Path.Combine(Folder, "Sydadex_" & Now.ToString("yyyyMMdd") & ".log"), Line & Environment.NewLine)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>Scrive la chiamata a una stored procedure con i suoi parametri (nome=valore).</summary>
        Public Shared Sub WriteSPLog(Optional Level As LevelType = LevelType.Debug, Optional Logger As LoggerType = LoggerType.Database,
                                     Optional Description As String = Nothing, Optional ParamNames() As String = Nothing,
                                     Optional ParamValues() As Object = Nothing, Optional Ex As Exception = Nothing)
            Dim Params As New List(Of String)
            If ParamNames IsNot Nothing Then
                For i = 0 To ParamNames.Length - 1
                    Params.Add(ParamNames(i) & "=" & If(ParamValues IsNot Nothing AndAlso i < ParamValues.Length, Convert.ToString(ParamValues(i)), ""))
                Next
            End If
            WriteLog(Level, Logger, Description & " (" & String.Join(", ", Params) & ")", Ex)
        End Sub

    End Class

End Namespace
