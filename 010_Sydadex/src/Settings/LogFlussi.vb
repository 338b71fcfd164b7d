Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Settings

    ''' <summary>Registro dei flussi scambiati con i punti vendita (tabella LogFlussi).</summary>
    Public Class LogFlussi
        Inherits AnagBase

        Public Enum Tipo As Short
            ImportaFlussi = 1
            ImportTPVariazioni = 2
            VarArtVarOff = 3
        End Enum

        ''' <summary>
        ''' A new LogFlusso has zeroed fields. SetDefault sets ID and IDPV to -1, Data to the
        ''' current time and DataFlusso to 1/1/1900.
        ''' </summary>
        Public Structure LogFlusso
            Dim ID As Long
            Dim IDPV As Integer
            Dim CodTipo As Tipo
            Dim Data As Date
            Dim DataFlusso As Date

            Public Sub SetDefault()
                ID = -1
                IDPV = -1
                CodTipo = Tipo.ImportaFlussi
                Data = Now
                DataFlusso = #1/1/1900#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "LogFlussi", "LogFlussi", {"ID"})
        End Sub

        ''' <summary>
        ''' Inserts the row and writes its new identity back into Item.ID, which is why Item is
        ''' passed ByRef. The bigint cast makes the result fit Long.
        ''' </summary>
        Public Sub AddItem(ByRef Item As LogFlusso)
            Item.ID = CLng(_MSSqlServer.ExecuteScalar("INSERT INTO LogFlussi (IDPV, CodTipo, Data, DataFlusso) VALUES (@IDPV, @CodTipo, @Data, @DataFlusso); SELECT CAST(SCOPE_IDENTITY() AS bigint)",
                                                      _DBConn, {"@IDPV", "@CodTipo", "@Data", "@DataFlusso"}, {Item.IDPV, CShort(Item.CodTipo), Item.Data, Item.DataFlusso}))
        End Sub

        ''' <summary>
        ''' An ID that has no row deletes nothing.
        ''' </summary>
        Public Sub DelItem(ID As Long)
            _MSSqlServer.ExecuteScalar("DELETE FROM LogFlussi WHERE ID = @ID", _DBConn, {"@ID"}, {ID})
        End Sub

        ''' <summary>ID della registrazione del punto vendita per tipo e data del flusso; -1 se non c'è.</summary>
        Public Function GetItemID(IDPV As Integer, CodTipo As Tipo, DataFlusso As Date) As Long
            ' DataFlusso must match exactly, time included. TOP 1 has no ORDER BY, so if rows
            ' repeat for the same point of sale, type and date, any one of their IDs may come
            ' back.
            Dim Value = _MSSqlServer.ExecuteScalar("SELECT TOP 1 ID FROM LogFlussi WHERE IDPV = @IDPV AND CodTipo = @CodTipo AND DataFlusso = @DataFlusso",
                                                   _DBConn, {"@IDPV", "@CodTipo", "@DataFlusso"}, {IDPV, CShort(CodTipo), DataFlusso})
            ' A missing row and a null ID both become -1, the same value SetDefault gives an
            ' unsaved ID.
            Return If(Value Is Nothing OrElse IsDBNull(Value), -1, CLng(Value))
        End Function

    End Class

End Namespace
