Imports Sydadex.FTP

Module Program

    Function Main(args As String()) As Integer
        ' Address, port, user and password are required, and the folder defaults to the root.
        If args.Length < 4 Then
            Console.WriteLine("Uso: SydadexFTP.Example <indirizzo> <porta> <utente> <password> [cartella]")
            Return 1
        End If
        Dim Cartella = If(args.Length > 4, args(4), "/")
        ' Using disposes the client on every return, including the one after a failed connect.
        Using Ftp As New Client(New Client.Params With {.Address = args(0), .Port = CInt(args(1)), .UserName = args(2), .UserPwd = args(3),
                                                        .PassiveMode = True, .TimeOut = 10000, .NumRetry = 1})
            AddHandler Ftp.ExecProgress, Sub(Desc, Nome, Dim_, Byte_, Perc) Console.WriteLine($"  {Desc} {Nome}: {Byte_}/{Dim_} byte ({Perc:0}%)")
            If Not Ftp.Connect() Then
                Console.WriteLine($"Connessione a {args(0)}:{args(1)} fallita")
                Return 2
            End If
            ' Un file creato qui e caricato nella cartella, perché l'elenco abbia almeno un file da scaricare.
            Dim Locale = IO.Path.Combine(IO.Path.GetTempPath(), "SydadexFTP.Example.txt")
            ' The timestamp makes the uploaded text change on each run.
            IO.File.WriteAllText(Locale, "Sydadex FTP " & Now.ToString("s"))
            ' TrimEnd keeps a root folder from producing "//esempio.txt".
            Console.WriteLine("Upload: " & Ftp.UploadFile(Locale, Cartella.TrimEnd("/"c) & "/esempio.txt"))
            Dim Files = Ftp.List("*.txt", Cartella)
            Console.WriteLine($"File *.txt in '{Cartella}': {String.Join(", ", Files)}")
            Dim Dest = IO.Path.Combine(IO.Path.GetTempPath(), "SydadexFTP.Example.scaricato.txt")
            ' Overwrite replaces any copy left by an earlier run.
            Console.WriteLine($"Download {Files(0)}: " & Ftp.Download(Cartella.TrimEnd("/"c) & "/" & Files(0), Dest, FluentFTP.FtpLocalExists.Overwrite))
            Console.WriteLine("Contenuto: " & IO.File.ReadAllText(Dest))
        End Using
        Return 0
    End Function

End Module
