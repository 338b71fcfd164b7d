Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Fidelity

    ''' <summary>Tessere fidelity (tabella TesseraFid); ConfigBin è il valore binario di configurazione che il chiamante passa.</summary>
    Public Class TessereFid
        Inherits AnagBaseItemWithIntIDAndStrCode

        Private ReadOnly _ConfigBin As Byte()

        Public Sub New(DBParams As MSSqlServer.DBParams, ConfigBin As Byte())
            MyBase.New(DBParams, "TesseraFid", "TesseraFid", "IDTessFid", "Codice", {"IDTessFid"})
            _ConfigBin = ConfigBin
        End Sub

    End Class

End Namespace
