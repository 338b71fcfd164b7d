Imports System.Collections.ObjectModel

Namespace [Shared]

    Public Module Extentions

        ''' <summary>
        ''' Converte gli elementi in interi, saltando quelli vuoti: il campo vuoto diviso da Split
        ''' arriva come {""} e dà una collezione vuota.
        ''' </summary>
        Public Function ArrayStringToCollectionInt(Values As String()) As Collection(Of Integer)
            Dim Result As New Collection(Of Integer)
            For Each Value In Values
                If Not String.IsNullOrWhiteSpace(Value) Then Result.Add(CInt(Value.Trim))
            Next
            Return Result
        End Function

        ''' <summary>Il campo all'indice dato, Nothing se la riga ne ha meno.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ElementAtOrNull(Values As String(), Index As Integer) As String
            Return Values.ElementAtOrDefault(Index)
        End Function

    End Module

End Namespace
