/*
 * Data shapes for one drawer transaction: a header with codes, start and end times and four
 * decimal totals, plus several InfoTaglio lists that pair a denomination value with a count and a
 * routing. EDrawerExtentionMethods folds each such list into one per-denomination detail record.
 */
using System;
using System.Collections.Generic;
using Microsoft.AspNetCore.Mvc;

namespace CymeLia
{
    public class EDrawerTrans
    {
        /// <summary>
        /// Stored as short; members after none take 1 to 9 in order (payment is 1, correctlevel is
        /// 9), while inventorySOA is set apart at 999.
        /// </summary>
        public enum TransTypes : short
        {
            none = 0,
            payment,
            refill,
            withdrawal,
            change,
            deposit,
            empty,
            @float,
            cashbox,
            correctlevel,
            inventorySOA = 999
        }

        /// <summary>
        /// No member has 0, so a default routing equals neither value and fails either routing
        /// filter.
        /// </summary>
        public enum RoutingType : short
        {
            recycle = 1,
            cashbox = 2
        }

        public TransTypes tipo { get; set; }
        public string codpv { get; set; }
        public int codcassetto { get; set; }
        public int codice { get; set; }
        public DateTime inizio { get; set; }
        public DateTime fine { get; set; }
        public decimal valrichiesti { get; set; }
        public decimal valinseriti { get; set; }
        public decimal valerogati { get; set; }
        public decimal valnonerogati { get; set; }

        public List<InfoTaglio> inseriti { get; set; }

        public List<InfoTaglio> erogati { get; set; }

        public List<InfoTaglio> trasferiti { get; set; }

        public List<InfoTaglio> generico1 { get; set; }

        public List<InfoTaglio> generico2 { get; set; }

        public List<InfoTaglio> generico3 { get; set; }

        public List<InfoTaglio> generico4 { get; set; }


    }

    public class InfoTaglio
    {
        /// <summary>
        /// ToEDrawerTransDet divides this by 100 to get currency units, so 500 counts as 5.00.
        /// </summary>
        public int valore { get; set; }
        public int quantita { get; set; }
        public CymeLia.EDrawerTrans.RoutingType routing { get; set; }

    }

    public class ClearEDrawerTransParams
    {

        public string codPV { get; set; }
        public int codEDrawer { get; set; }
        public DateTime data { get; set; }

    }
}
