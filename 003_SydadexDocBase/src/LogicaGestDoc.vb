Imports Sydadex.DB.SqlServer

Namespace Global.Sydadex.Doc

    ''' <summary>Logica dei documenti come la chiamano i flussi (002): i calcoli sono quelli di LogicaGestDocBase.</summary>
    Public Class LogicaGestDoc
        Inherits Base.LogicaGestDocBase
        Implements IDisposable

        Private ReadOnly _DBParams As MSSqlServer.DBParams

        Public Sub New(DBParams As MSSqlServer.DBParams)
            _DBParams = DBParams
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
