Namespace Settings

    ''' <summary>Agente di caricamento dei flussi nei punti vendita: i file che attende.</summary>
    Public NotInheritable Class LoadAgent
        ''' <summary>File delle variazioni scritto da ExportTPVariazioni e letto da ImportTPVariazioni.</summary>
        Public Const TPVariazioniPattern As String = "TPVariazioni*.txt"
    End Class

End Namespace
