Imports SharpCompress.Archives
Imports SharpCompress.Common
Imports SharpCompress.Writers

Namespace [Shared]

    ''' <summary>Archivi compressi tramite SharpCompress: scrive zip (Deflate), legge zip, 7z, rar, tar.</summary>
    Public Class SevenZipCompress

        Public Enum CompressionLevel
            Normal = 6
        End Enum

        Public Enum CompressionMethod
            Deflate
        End Enum

        Public Enum OutArchiveFormat
            Zip
        End Enum

        ''' <summary>Comprime un file; senza ArchiveName l'archivio è il file stesso con ".zip" in coda.</summary>
        Public Sub Compress(ByVal FileName As String, ByVal ArchiveName As String, ByVal DeleteSource As Boolean)
            Compress({FileName}, If(ArchiveName, FileName & ".zip"), DeleteSource)
        End Sub

        ''' <summary>
        ''' Comprime i file in ArchiveName (sovrascritto); con DirectoryStructure i nomi nell'archivio
        ''' mantengono il percorso, altrimenti solo il nome del file; FastCompression privilegia la velocità.
        ''' </summary>
        Public Sub Compress(ByVal Files As String(), ByVal ArchiveName As String, ByVal DeleteSource As Boolean,
                            Optional ByVal Level As CompressionLevel = CompressionLevel.Normal, Optional ByVal Method As CompressionMethod = CompressionMethod.Deflate,
                            Optional ByVal Format As OutArchiveFormat = OutArchiveFormat.Zip, Optional ByVal DirectoryStructure As Boolean = False,
                            Optional ByVal FastCompression As Boolean = False)
            Using Out = IO.File.Create(ArchiveName), W = WriterFactory.OpenWriter(Out, ArchiveType.Zip, New WriterOptions(CompressionType.Deflate, If(FastCompression, 1, CInt(Level))))
                For Each F In Files
                    W.Write(If(DirectoryStructure, F.Substring(IO.Path.GetPathRoot(F).Length), IO.Path.GetFileName(F)), F)
                Next
            End Using
            If DeleteSource Then
                For Each F In Files
                    IO.File.Delete(F)
                Next
            End If
        End Sub

        ''' <summary>Estrae l'archivio (formato riconosciuto dal contenuto) in OutputFolder; False se non riesce.</summary>
        Public Function Uncompress(ByVal ArchiveName As String, ByVal OutputFolder As String) As Boolean
            Try
                IO.Directory.CreateDirectory(OutputFolder)
                Using A = ArchiveFactory.OpenArchive(ArchiveName)
                    A.WriteToDirectory(OutputFolder, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
                End Using
                Return True
            Catch ex As Exception
                Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Exception, "Estrazione non riuscita: " & ArchiveName, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Archivia un file elaborato nella sottocartella Backup della sua cartella, come
        ''' yyyyMMddHHmmss_nome.zip, così non viene ripreso dalla ricerca dei file da elaborare.
        ''' </summary>
        Public Sub BackupFile(ByVal FileName As String, ByVal DeleteSource As Boolean)
            Dim Cartella = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), "Backup")
            IO.Directory.CreateDirectory(Cartella)
            Compress(FileName, IO.Path.Combine(Cartella, Now.ToString("yyyyMMddHHmmss_") & IO.Path.GetFileName(FileName) & ".zip"), DeleteSource)
        End Sub

    End Class

End Namespace
