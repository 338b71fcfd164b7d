Namespace [Shared]

    Public Class Processes

        ''' <summary>
        ''' Avvia un comando esterno (es. un .bat) con lo stile di finestra dato; con Attendi aspetta al più
        ''' TimeOut millisecondi. Restituisce il codice di uscita, -1 se non atteso o non terminato.
        ''' </summary>
        Public Shared Function ExecExtCmd(ByVal Comando As String, ByVal Argomenti As String, ByVal Stile As AppWinStyle,
                                          ByVal TimeOut As Integer, ByVal Attendi As Boolean, ByVal CartellaLavoro As String) As Integer
            Dim Info As New ProcessStartInfo(Comando, If(Argomenti, ""))
            If Not String.IsNullOrEmpty(CartellaLavoro) Then Info.WorkingDirectory = CartellaLavoro
            Select Case Stile
                Case AppWinStyle.Hide : Info.WindowStyle = ProcessWindowStyle.Hidden
                Case AppWinStyle.MinimizedFocus, AppWinStyle.MinimizedNoFocus : Info.WindowStyle = ProcessWindowStyle.Minimized
                Case AppWinStyle.MaximizedFocus : Info.WindowStyle = ProcessWindowStyle.Maximized
            End Select
            Using P = Process.Start(Info)
                If Attendi AndAlso P.WaitForExit(TimeOut) Then Return P.ExitCode
            End Using
            Return -1
        End Function

    End Class

End Namespace
