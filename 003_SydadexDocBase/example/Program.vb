Imports Sydadex.Base.Enumerati
Imports Sydadex.Doc.Base

Module Program

    ''' <summary>
    ''' Builds a sale document in memory, computes its totals with ventilation and prints each row's
    ''' total and share, then the total lines.
    ''' </summary>
    Sub Main()
        ' Righe di un documento di vendita con le colonne che LogicaGestDocBase legge e scrive.
        Dim Righe As New DataTable()
        ' The Long id columns get no default, so the rows added below leave them DBNull.
        For Each Nome In {"IDDocVendTestata", "IDArt", "IDUnitaMisura", "IDScontrino", "IDDocVendTestataRif"}
            Righe.Columns.Add(Nome, GetType(Long))
        Next
        For Each Nome In {"NumRiga", "NumRigaRif", "ArtCompostoNumRigaRif", "PezziImballo"}
            ' NumRiga also defaults to 1, but each row below overwrites it with
            ' DocVend_ComputeNumRiga.
            Righe.Columns.Add(Nome, GetType(Integer)).DefaultValue = 1
        Next
        For Each Nome In {"CodTipo", "CodTipoVendArt", "CodOmaggio", "ArtCompostoRigaRifCodTipo"}
            ' Here every Short code defaults to -1, while the test table uses 0 for all of them
            ' except ArtCompostoRigaRifCodTipo; the rows below set CodTipo and CodOmaggio
            ' themselves.
            Righe.Columns.Add(Nome, GetType(Short)).DefaultValue = -1
        Next
        For Each Nome In {"AliquotaIVA", "Prezzo", "ScontoVal", "ScontoPerc", "CostoAggVal", "CostoAggPerc", "PrezzoNetto",
                          "Quantita", "QtaMisura", "Imponibile", "Imposta", "Totale", "ValVentilazione"}
            ' A zero default keeps the amount columns not set below, such as Prezzo, QtaMisura and
            ' ValVentilazione, numeric instead of DBNull when the totals are computed.
            Righe.Columns.Add(Nome, GetType(Decimal)).DefaultValue = 0D
        Next
        For Each Nome In {"Descrizione", "CodAliquotaIVA", "Nota", "SiglaUnitaMisura", "CodArt", "Lotto"}
            Righe.Columns.Add(Nome, GetType(String))
        Next
        Righe.Columns.Add("DataLotto", GetType(Date))
        Righe.Columns.Add("DataScadenzaLotto", GetType(Date))
        Righe.Columns.Add("UnitaMisuraFLImballo", GetType(Boolean)).DefaultValue = False

        Dim Logica As New LogicaGestDocBase()
        ' Descrizione, Quantita, Totale, AliquotaIVA, omaggio
        For Each Merce In {({"Pasta 500g", 4D, 6D, 10D, False}), ({"Olio EVO 1l", 2D, 19.8D, 22D, False}),
                           ({"Vino rosso", 1D, 7.5D, 22D, False}), ({"Grembiule omaggio", 1D, 3D, 22D, True})}
            Dim Riga = Righe.NewRow()
            ' This is computed before Rows.Add, so the new row is not counted yet; the maximum
            ' plus one gives 1, 2, 3 and 4 for the four goods.
            Riga("NumRiga") = Logica.DocVend_ComputeNumRiga(Righe)
            Riga("CodTipo") = DocVendRiga_Tipo.Merce
            ' Code 1 marks the apron as a free gift; in the tests such rows stay out of the goods
            ' total and get no ventilation share.
            Riga("CodOmaggio") = If(CBool(Merce(4)), 1, DocVendRiga_TipoOmaggio.NonOmaggio)
            Riga("Descrizione") = Merce(0)
            Riga("Quantita") = Merce(1)
            Riga("Totale") = Merce(2)
            Riga("AliquotaIVA") = Merce(3)
            Righe.Rows.Add(Riga)
        Next
        ' The note row takes NumRiga 5 and carries no value, so the goods total stays 6 + 19.8 +
        ' 7.5 = 33.3.
        Logica.DocVend_AddRigaNota("Consegna entro venerdi'", Righe)

        ' Sconto 5%, costo aggiuntivo 1,00, trasporto 4,90 al 22%, con ventilazione sulle righe.
        Dim Totali = Logica.DocVend_ComputeTotali(Righe, 0D, 1D, 5D, 0D, 0D, 4.9D, 22D, True)

        For Each Riga As DataRow In Righe.Rows
            ' Up to eight decimals are shown, the precision in which the tests see ventilation
            ' shares such as 3.33333333.
            Console.WriteLine("{0,2} {1,-24} {2,8:0.00} ventilazione {3:0.00######}", Riga("NumRiga"), Riga("Descrizione"), Riga("Totale"), Riga("ValVentilazione"))
        Next
        Console.WriteLine()
        ' Each total row pairs a description with its value; the tests read the same rows by the
        ' codes 0 to 6.
        For Each Totale As DataRow In Totali.Rows
            Console.WriteLine("{0,-14} {1,10:0.00}", Totale("Descrizione"), Totale("Valore"))
        Next
    End Sub

End Module
