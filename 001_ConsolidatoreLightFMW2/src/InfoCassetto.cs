using System;

namespace ConsolidatoreLightFMW2
{
    /// <summary>
    /// Classe per la gestione della riga di apertura cassetto
    /// </summary>
    public class InfoCassetto
    {
        // varaibili di istanza
        protected char[] _TagCassetto;
        private char[] _CodiceTag;
        private char[] _DescrizioneCassetto;
        private char[] _CodModifCassetto;
        private char[] _DescrModifCassetto;
        private double _QuantitaCassetto;
        private double _AmmontareCassetto;
        private double _ConversioneCassetto;
        private double _AmmDichiaratoCassetto;
        private int _NumPrelievoCassetto;
        private int _NumVersamentoCassetto;
        private bool _AzzeraCCD;
        private decimal _dettaglioQtaTenderCCD;
        private decimal _dettaglioValTenderCCD;

        /// <summary>
        /// Cotruttore di default
        /// </summary>
        public InfoCassetto()
        {
            // Fixed sizes of the text fields in the drawer record. A value assigned through a
            // setter replaces the array and may have any length.
            _TagCassetto = new char[2];
            _CodiceTag = new char[32];
            _DescrizioneCassetto = new char[20];
            _CodModifCassetto = new char[20];
            _DescrModifCassetto = new char[20];
            this.Init();
        }

        /// <summary>
        /// Converte un char_array in string
        /// </summary>
        /// <param name="vCharArray"></param>
        /// <returns></returns>
        private string ConvertiCharArrayToString(char[] vCharArray)
        {
            // The string ends at the first NUL, so trailing padding is dropped. A NUL in first
            // position yields an empty string.
            string wRis = String.Empty;
            try
            {
                for (Int16 i = 0; i < vCharArray.Length; i++)
                {
                    if (vCharArray[i] == '\0')
                        break;
                    wRis += vCharArray[i].ToString();
                }
            }
            catch
            {
                wRis = String.Empty;
            }
            return wRis;
        }

        /// <summary>
        /// Inizializza la classe
        /// </summary>
        private void Init()
        {
            // Array.Initialize does not alter a char array, so these fields keep their contents.
            // Only the numeric and bool fields below are reset to zero or false.
            _TagCassetto.Initialize();
            _CodiceTag.Initialize();
            _DescrizioneCassetto.Initialize();
            _QuantitaCassetto = 0;
            _AmmontareCassetto = 0;
            _ConversioneCassetto = 0;
            _AmmDichiaratoCassetto = 0;
            _NumPrelievoCassetto = 0;
            _NumVersamentoCassetto = 0;
            this._AzzeraCCD = false;
            _dettaglioQtaTenderCCD=0;
            _dettaglioValTenderCCD=0;
        }

        /// <summary>
        /// Pulisce la classe
        /// </summary>
        public void Clear()
        {
            // Resets the counters and amounts so the instance can be reused for another drawer
            // row.
            this.Init();
        }

        /// <summary>
        /// Tag del cassetto
        /// </summary>
        public char[] TagCassetto
        {
            get { return _TagCassetto; }
            // The setter stores the caller's array reference without copying it. Later changes
            // made by the caller show through.
            set { _TagCassetto = value; }
        }

        /// <summary>
        /// Istring del Tag Cassetto
        /// </summary>
        public string TagCassettoSTR
        {
            // Recomputed on every read from the current array contents.
            get { return this.ConvertiCharArrayToString(this.TagCassetto); }
        }

        /// <summary>
        /// Codice del Tag
        /// </summary>
        public char[] CodiceTag
        {
            get { return _CodiceTag; }
            set { _CodiceTag = value; }
        }

        /// <summary>
        /// String di CodiceTag
        /// </summary>
        public string CodiceTagSTR
        {
            get { return this.ConvertiCharArrayToString(this.CodiceTag); }
        }

        /// <summary>
        /// Descrizione cassetto
        /// </summary>
        public char[] DescrizioneCassetto
        {
            get { return _DescrizioneCassetto; }
            set { _DescrizioneCassetto = value; }
        }

        /// <summary>
        /// String di descrizione cassetto
        /// </summary>
        public string DescrizioneCassettoSTR
        {
            get { return this.ConvertiCharArrayToString(this.DescrizioneCassetto); }
        }

        /// <summary>
        /// Codice modalità
        /// </summary>
        public char[] CodModifCassetto
        {
            get { return _CodModifCassetto; }
            set { _CodModifCassetto = value; }
        }

        /// <summary>
        /// String delsil codice modalità
        /// </summary>
        public string CodModifCassettoSTR
        {
            get { return this.ConvertiCharArrayToString(this.CodModifCassetto); }
        }

        /// <summary>
        /// Descrizione modalità
        /// </summary>
        public char[] DescrModifCassetto
        {
            get { return _DescrModifCassetto; }
            set { _DescrModifCassetto = value; }
        }

        /// <summary>
        /// String delle descrizione modalità
        /// </summary>
        public string DescrModifCassettoSTR
        {
            get { return this.ConvertiCharArrayToString(this.DescrModifCassetto); }
        }

        /// <summary>
        /// Qunatita
        /// </summary>
        public double QuantitaCassetto
        {
            get { return _QuantitaCassetto; }
            set { _QuantitaCassetto = value; }
        }

        /// <summary>
        /// Ammontare
        /// </summary>
        public double AmmontareCassetto
        {
            get { return _AmmontareCassetto; }
            set { _AmmontareCassetto = value; }
        }

        /// <summary>
        /// Conversione valore
        /// </summary>
        public double ConversioneCassetto
        {
            get { return _ConversioneCassetto; }
            set { _ConversioneCassetto = value; }
        }

        /// <summary>
        /// Ammontare dichiarato
        /// </summary>
        public double AmmDichiaratoCassetto
        {
            get { return _AmmDichiaratoCassetto; }
            set { _AmmDichiaratoCassetto = value; }
        }

        /// <summary>
        /// Numero di prelievi
        /// </summary>
        public int NumPrelievoCassetto
        {
            get { return _NumPrelievoCassetto; }
            set { _NumPrelievoCassetto = value; }
        }

        /// <summary>
        /// Numero di versamenti
        /// </summary>
        public int NumVersamentoCassetto
        {
            get { return _NumVersamentoCassetto; }
            set { _NumVersamentoCassetto = value; }
        }

        /// <summary>
        /// Carica di fondo su CCD
        /// </summary>
        public bool AzzeraCCD
        {
            get { return _AzzeraCCD; }
            set { _AzzeraCCD = value; }
        }

        /// <summary>
        /// Valore iniziale CCD
        /// </summary>
        public decimal DettaglioQtaTenderCCD
        {
            get { return _dettaglioQtaTenderCCD; }
            set { _dettaglioQtaTenderCCD = value; }
        }

        /// <summary>
        /// Valore iniziale CCD
        /// </summary>
        public decimal DettaglioValTenderCCD
        {
            get { return _dettaglioValTenderCCD; }
            set { _dettaglioValTenderCCD = value; }
        }
    }
}
