namespace belnetor.OfficeLine.Integration.Print
{
    #region Using Directives

    using System.Diagnostics.CodeAnalysis;

    #endregion

    /// <summary>
    /// Enthält die Konstanten welche im Druckkontext verwendet werden.
    /// </summary>
    [SuppressMessage("StyleCop.CSharp.MaintainabilityRules", "SA1126:PrefixCallsCorrectly", Justification = "A call does not need to be prefixed, because parent is static")]
    public class PrintConstants
    {
        #region Private Fields

        /// <summary>
        /// OL-Konstante für den Druckstatus: „Bearbeitung“
        /// </summary>
        private const short _olAbfDruckkzBearbeitung = 0;

        /// <summary>
        /// OL-Konstante für den Druckstatus: „im Vorschaustapel“
        /// </summary>
        private const short _olAbfDruckkzDruckenVorschau = 1;

        /// <summary>
        /// OL-Konstante für den Druckstatus: „sofort drucken“
        /// </summary>
        private const short _olAbfDruckkzDruckenSofort = 2;

        /// <summary>
        /// OL-Konstante für den Druckstatus: „im Druckstapel“
        /// </summary>
        private const short _olAbfDruckkzDruckenStapel = 3;

        /// <summary>
        /// OL-Konstante für den Druckstatus: „Druckfreigabe“ und im Vorschaustapel
        /// </summary>
        private const short _olAbfDruckkzFreigabeVorschau = 4;

        /// <summary>
        /// OL-Konstante für den Druckstatus: „Druckfreigabe“ und Sofortdruck
        /// </summary>
        private const short _olAbfDruckkzFreigabeSofort = 5;

        /// <summary>
        /// OL-Konstante für den Druckstatus: „Druckfreigabe“ und im Druckstapel
        /// </summary>
        private const short _olAbfDruckkzDruckstapel = 6;

        /// <summary>
        /// OL-Konstante für den Druckstatus: „gedruckt“
        /// </summary>
        private const short _olAbfDruckkzGedruckt = 7;

        /// <summary>
        /// OL-Konstante für den Belegstatus: „Bearbeitung“
        /// </summary>
        private const short _olAbfBelegstatusBearbeitung = 0;

        /// <summary>
        /// OL-Konstante für den Belegstatus: „Druckfreigabe“
        /// </summary>
        private const short _olAbfBelegstatusDruckfreigabe = 1;

        /// <summary>
        /// OL-Konstante für den Belegstatus: „gedruckt“
        /// </summary>
        private const short _olAbfBelegstatusGedruckt = 2;

        /// <summary>
        /// Temporäre Tabellen enthalten den Prefix „t“.
        /// </summary>
        private const string _dataSourcesPraefixTempTable = "t";

        /// <summary>
        /// Drucken es dynamischen DataSources enthalten den Prefix „dts“.
        /// </summary>
        private const string _dataSourcesPraefixPrintDataSource = "dts";

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets mit der OL-Konstante für den Druckstatus: „Bearbeitung“
        /// </summary>
        public static short OLAbfDruckkzBearbeitung
        {
            get
            {
                // The print status values run from 0 (Bearbeitung) to 7 (gedruckt). The document
                // status values are a separate range from 0 to 2.
                return _olAbfDruckkzBearbeitung;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Druckstatus: „im Vorschaustapel“
        /// </summary>
        public static short OLAbfDruckkzDruckenVorschau
        {
            get
            {
                return _olAbfDruckkzDruckenVorschau;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Druckstatus: „sofort drucken“
        /// </summary>
        public static short OLAbfDruckkzDruckenSofort
        {
            get
            {
                return _olAbfDruckkzDruckenSofort;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Druckstatus: „im Druckstapel“
        /// </summary>
        public static short OLAbfDruckkzDruckenStapel
        {
            get
            {
                return _olAbfDruckkzDruckenStapel;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Druckstatus: „Druckfreigabe“ und im Vorschaustapel
        /// </summary>
        public static short OLAbfDruckkzFreigabeVorschau
        {
            get
            {
                return _olAbfDruckkzFreigabeVorschau;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Druckstatus: „Druckfreigabe“ und Sofortdruck
        /// </summary>
        public static short OLAbfDruckkzFreigabeSofort
        {
            get
            {
                return _olAbfDruckkzFreigabeSofort;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Druckstatus: „Druckfreigabe“ und im Druckstapel
        /// </summary>
        public static short OLAbfDruckkzDruckstapel
        {
            get
            {
                return _olAbfDruckkzDruckstapel;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Druckstatus: „gedruckt“
        /// </summary>
        public static short OLAbfDruckkzGedruckt
        {
            get
            {
                return _olAbfDruckkzGedruckt;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Belegstatus: „Bearbeitung“
        /// </summary>
        public static short OLAbfBelegstatusBearbeitung
        {
            get
            {
                // Document status, not print status. The same numbers mean different states in the
                // two groups.
                return _olAbfBelegstatusBearbeitung;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Belegstatus: „Druckfreigabe“
        /// </summary>
        public static short OLAbfBelegstatusDruckfreigabe
        {
            get
            {
                return _olAbfBelegstatusDruckfreigabe;
            }
        }

        /// <summary>
        /// Gets mit der OL-Konstante für den Belegstatus: „gedruckt“
        /// </summary>
        public static short OLAbfBelegstatusGedruckt
        {
            get
            {
                return _olAbfBelegstatusGedruckt;
            }
        }

        /// <summary>
        /// Gets mit dem Prefix einer temporären Tabelle.
        /// </summary>
        public static string DataSourcesPraefixTempTable
        {
            get
            {
                // Prefix that marks a data source name as a temporary table.
                return _dataSourcesPraefixTempTable;
            }
        }

        /// <summary>
        /// Gets mit dem Prefix einer dynamischen Datasource.
        /// </summary>
        public static string DataSourcesPraefixPrintDataSource
        {
            get
            {
                // Prefix that marks a data source name as a dynamic print data source.
                return _dataSourcesPraefixPrintDataSource;
            }
        }

        #endregion 
    }

}
