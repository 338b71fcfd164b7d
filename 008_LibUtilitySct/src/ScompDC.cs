/*
 * Expands a compressed byte stream in which each control byte governs up to eight output bytes,
 * taking its bits from bit 0 upward. A set bit outputs the byte predicted for the last two output
 * bytes, read from a context table. A clear bit copies the next input byte and stores it as that
 * prediction. The caller fills m_pcBuffIn, calls riScompatta with the count of valid input bytes,
 * and reads the result from m_acBuffOut.
 */
using System;

namespace LibUtilitySct
{
    public class ScompDC
    {
        /// <summary>
        /// Prediction table indexed by (byte before last &lt;&lt; 3) ^ last byte; the largest such
        /// index stays below 2048, and each call clears it so every prediction starts at zero.
        /// </summary>
        private byte[] pcTable = new byte[2048];
        public byte[] m_pcBuffIn = new byte[90000];
        public byte[] m_acBuffOut = new byte[90000];
        private Int64 m_vlLenDcCompatto;

        public Int64 riScompatta(Int64 vlLungBuff)
        {
            Int32 vlI;
            byte pcStack, pcRoof, pcFloor;
            Int32 vlJ;
            byte pucOperatore = 0x00;
            Int64 vlcntIn = 0;
            Int64 vlIndExtract = 0;

            m_vlLenDcCompatto = 0;
            Array.Clear(pcTable, 0, pcTable.Length);
            Array.Clear(m_acBuffOut, 0, m_acBuffOut.Length);
            pcRoof = pcFloor = 0;
            pucOperatore = 0;

            vlcntIn = 0;
            pcStack = 0;
            vlJ = 8;
            vlI = 0;
            while (vlcntIn < vlLungBuff)   // cntIn e' SEMPRE indicizzato sul buffin
            {
                // A new control byte is read only once the previous one is used up; pucOperatore
                // keeps a freshly read control byte from being replaced before any of its bits are
                // consumed.
                if (vlI == 0 && pucOperatore != 1)
                {
                    byte tmp = m_pcBuffIn[vlcntIn];
                    vlcntIn++;
                    pcStack = tmp;
                    pucOperatore = 1;
                }

                for (vlJ = vlI; vlJ < 8; vlJ++)
                {
                    if ((pcStack & (1 << vlJ)) != 0)// and ad 1 bit a sinistra della prima occorrenza
                    {  // lettura da tabella
                        // Example: control byte 0x05 with empty history makes bit 0 output table
                        // entry 0 (still zero), bit 1 copy the next input byte, and bit 2 look up
                        // the entry for the new two-byte context.
                        vlI = pcTable[pcRoof << 3 ^ pcFloor];
                        pucOperatore = 0;
                    }
                    else                // lettura da buffin
                    {
                        // Input ran out partway through a control byte, so the remaining bits are
                        // dropped and the while condition ends the call.
                        if (vlLungBuff <= vlcntIn)
                            break;
                        vlI = m_pcBuffIn[vlcntIn];
                        pcTable[pcRoof << 3 ^ pcFloor] = (byte)vlI;
                        pucOperatore = 0;
                        vlcntIn++;
                    }
                    m_acBuffOut[vlIndExtract] = (byte)vlI;
                    vlIndExtract++;
                    pcRoof = pcFloor;
                    pcFloor = (byte)vlI;
                }
                if (vlJ >= 8)
                    vlI = 0;
                else
                    vlI = (byte)vlJ;
                // When fewer than 50 slots remain, the count is added to the total and writing
                // restarts at index 0. The margin leaves room for the up to eight bytes one
                // control byte adds, and the end of input adds the final count.
                if (vlIndExtract >= m_acBuffOut.Length - 50 || vlLungBuff <= vlcntIn)
                {
                    m_vlLenDcCompatto += vlIndExtract;
                    vlIndExtract = 0;
                }
            }
            return m_vlLenDcCompatto;
        }

    }
}
