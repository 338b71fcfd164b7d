/*
 * Folds a list of InfoTaglio entries into one EDrawerTransactionDetail. Each entry's count is
 * added to the field for its denomination, and its value times its count is added to a running
 * total. A routing filter can restrict this to entries with one routing. The caller's parent id
 * and type are copied onto the result unchanged.
 */
using Sydadex.Doc.EDrawerTransactionDetails;
using CymeLia;
using System;
using System.Collections.Generic;

internal static class EDrawerExtentionMethods
{
    /// <summary>
    /// Returns null for a null or empty list. When Routing is given and no entry matches it, the
    /// result is still a detail, with every count and the total at zero.
    /// </summary>
    internal static EDrawerTransactionDetail? ToEDrawerTransDet(this List<InfoTaglio>? Items, Int64 IDEDrawerTrans, Sydadex.Base.Enumerati.EDrawerTransactionDetails_Tipo Tipo, EDrawerTrans.RoutingType? Routing )

    {
        if (Items is object && Items.Count > 0)
        {
            var EDrawerDet = new EDrawerTransactionDetail() { IDEDrawerTrans = IDEDrawerTrans, Tipo = Tipo };
            for (int i = 0, loopTo = Items.Count - 1; i <= loopTo; i++)
            {
                var it = Items[i];
                // Entries whose routing differs are skipped completely, so they add neither to a
                // count field nor to ValTotale.
                if (Routing.HasValue)
                {
                    if (Routing.Value != it.routing)
                        continue;
                }

                // Only these fifteen exact values have a field. Any other value changes no count,
                // yet still adds to ValTotale below. Repeated entries with the same value
                // accumulate into the same field.
                switch (it.valore)
                {
                    case 1:
                        {
                            EDrawerDet.Qta00001 += it.quantita;
                            break;
                        }

                    case 2:
                        {
                            EDrawerDet.Qta00002 += it.quantita;
                            break;
                        }

                    case 5:
                        {
                            EDrawerDet.Qta00005 += it.quantita;
                            break;
                        }

                    case 10:
                        {
                            EDrawerDet.Qta00010 += it.quantita;
                            break;
                        }

                    case 20:
                        {
                            EDrawerDet.Qta00020 += it.quantita;
                            break;
                        }

                    case 50:
                        {
                            EDrawerDet.Qta00050 += it.quantita;
                            break;
                        }

                    case 100:
                        {
                            EDrawerDet.Qta00100 += it.quantita;
                            break;
                        }

                    case 200:
                        {
                            EDrawerDet.Qta00200 += it.quantita;
                            break;
                        }

                    case 500:
                        {
                            EDrawerDet.Qta00500 += it.quantita;
                            break;
                        }

                    case 1000:
                        {
                            EDrawerDet.Qta01000 += it.quantita;
                            break;
                        }

                    case 2000:
                        {
                            EDrawerDet.Qta02000 += it.quantita;
                            break;
                        }

                    case 5000:
                        {
                            EDrawerDet.Qta05000 += it.quantita;
                            break;
                        }

                    case 10000:
                        {
                            EDrawerDet.Qta10000 += it.quantita;
                            break;
                        }

                    case 20000:
                        {
                            EDrawerDet.Qta20000 += it.quantita;
                            break;
                        }

                    case 50000:
                        {
                            EDrawerDet.Qta50000 += it.quantita;
                            break;
                        }
                }

                if (it.quantita != 0)
                {
                    // The cast to decimal happens before the division, so small values survive: 5
                    // / 100 in int is 0, while (decimal)5 / 100M is 0.05. For valore 500 and
                    // quantita 3 this adds 15.00. A negative quantita lowers the total.
                    EDrawerDet.ValTotale += it.quantita * ((decimal)it.valore / 100M);
                }
            }

            return EDrawerDet;
        }
        else
        {
            return null;
        }
    }

}
