/*
 * Holds the settings of a label print request as a data container. Scalar values are read through
 * GetValue and written through the indexer, each under a string key. Six child lists are kept
 * through GetChild and SetChild: variants, Chargen, Seriennummern, free-input Chargen, free-input
 * Seriennummern and configuration entries. The parameterless constructor starts with six empty
 * child lists, while the constructor taking an IDataContainerElement passes it to the base class
 * and creates none. Merge builds a new container from another item's scalar values, child lists
 * and identity fields.
 */
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
	/// <summary>
	/// Every property is a thin wrapper over a stored key, so the key string is the real contract.
	/// Changing a key means values already stored under the old key are no longer found through the
	/// property.
	/// </summary>
	public class MenuEtikettendruckItem : DataContainer
	{
		#region Constructors (2) 

        /// <summary>
        /// Creating all six child sets here lets code working on a freshly built item add to any
        /// list straight away. Merge later replaces these sets with its own.
        /// </summary>
        public MenuEtikettendruckItem()
        {
            ArtikelVariantenItems = new DataContainerSet<MenuEtikettendruckVariantenItem>(); // Artikelvarianten-Liste erzeugen
            ArtikelChargenItems = new DataContainerSet<MenuEtikettendruckChargenSerienNrItem>(); // Artikelchargen-Liste erzeugen
            ArtikelSeriennummernItems = new DataContainerSet<MenuEtikettendruckChargenSerienNrItem>(); // Artikelseriennummern-Liste erzeugen
            ArtikelChargenItemsFreeInput = new DataContainerSet<MenuEtikettendruckChargenSerienNrItem>(); // Artikelchargen freie Eingabe-Liste erzeugen
            ArtikelSeriennummernItemsFreeInput = new DataContainerSet<MenuEtikettendruckChargenSerienNrItem>(); // Artikelseriennummern freie Eingabe-Liste erzeugen
            ConfigItems = new DataContainerSet<MenuEtikettendruckConfigItem>(); // Konfigurations-Liste erzeugen
        }

        /// <summary>
        /// The result is built only from item; the instance Merge is called on is never read.
        /// AuspraegungId, the four Show properties, MengeDifferenz, MengeAufEtikett and the two
        /// Referenz properties are not taken from item.
        /// </summary>
        public MenuEtikettendruckItem Merge(MenuEtikettendruckItem item)
        {
            // The object initializer first runs the parameterless constructor, so newItem already
            // has six empty child sets before the copying below replaces them.
            MenuEtikettendruckItem newItem = new MenuEtikettendruckItem
            {
                Mandant = item.Mandant,
                UserName = item.UserName,
                Kunde = item.Kunde,
                KundeVkPreis = item.KundeVkPreis,
                UebernahmeInAdresse = item.UebernahmeInAdresse,
                ArtikelnummerVon = item.ArtikelnummerVon,
                ArtikelnummerBis = item.ArtikelnummerBis,
                AuspraegungIdVon = item.AuspraegungIdVon,
                AuspraegungIdBis = item.AuspraegungIdBis,
                ArtikelgruppeVon = item.ArtikelgruppeVon,
                ArtikelgruppeBis = item.ArtikelgruppeBis,
                Artikelgruppen = item.Artikelgruppen,
                ProduktionVariante = item.ProduktionVariante,
                NurGrundartikel = item.NurGrundartikel,
                NurStandardEAN = item.NurStandardEAN,
                ChargeSerienNrDrucken = item.ChargeSerienNrDrucken,
                FreieChargeSerienNrEingabe = item.FreieChargeSerienNrEingabe,
                Sortierung = item.Sortierung,
                DruckSofort = item.DruckSofort,
                Vorschau = item.Vorschau,
                Anzahl = item.Anzahl,
                Bericht = item.Bericht,
                Drucker = item.Drucker,
                UebernahmeReportPrinterDef = item.UebernahmeReportPrinterDef,
                DruckjobId = item.DruckjobId,
                ConnId = item.ConnId,
                MengeGesamt = item.MengeGesamt,
                MengeAuswahl = item.MengeAuswahl
            };

            newItem.MengeGesamt = item.MengeGesamt;

            // Each list gets a fresh set filled with item's elements. Adding to or removing from a
            // list on the new item therefore leaves item's own set unchanged, and an empty list on
            // item yields an empty set here.
            newItem.ArtikelChargenItems = new DataContainerSet<MenuEtikettendruckChargenSerienNrItem>();
            item.ArtikelChargenItems.ForEach(p => newItem.ArtikelChargenItems.Add(p));
            newItem.ArtikelSeriennummernItems = new DataContainerSet<MenuEtikettendruckChargenSerienNrItem>();
            item.ArtikelSeriennummernItems.ForEach(p => newItem.ArtikelSeriennummernItems.Add(p));
            newItem.ArtikelVariantenItems = new DataContainerSet<MenuEtikettendruckVariantenItem>();
            item.ArtikelVariantenItems.ForEach(p => newItem.ArtikelVariantenItems.Add(p));
            newItem.ConfigItems = new DataContainerSet<MenuEtikettendruckConfigItem>();
            item.ConfigItems.ForEach(p => newItem.ConfigItems.Add(p));
            newItem.ArtikelChargenItemsFreeInput = new DataContainerSet<MenuEtikettendruckChargenSerienNrItem>();
            item.ArtikelChargenItemsFreeInput.ForEach(p => newItem.ArtikelChargenItemsFreeInput.Add(p));
            newItem.ArtikelSeriennummernItemsFreeInput = new DataContainerSet<MenuEtikettendruckChargenSerienNrItem>();
            item.ArtikelSeriennummernItemsFreeInput.ForEach(p => newItem.ArtikelSeriennummernItemsFreeInput.Add(p));

            // Tracking mode, key, uuid and version stamp are taken over as well, so the new
            // container carries the same identity and version values as item.
            newItem.ChangeTrackingMode = item.ChangeTrackingMode;
            newItem.KeyValue = item.KeyValue;
            newItem.UuidValue = item.UuidValue;
            newItem.VersionStamp = item.VersionStamp;

            return newItem;
        }

		/// <summary>
		/// No child sets are created here; whatever the container holds comes from dc through the
		/// base constructor.
		/// </summary>
		public MenuEtikettendruckItem(IDataContainerElement dc)
            : base(dc)
		{
		}

		#endregion Constructors 

        #region Properties (37) 

        /// <summary>
        /// Each scalar getter's type argument has to match how the value is stored under its key.
        /// Mandant is a short, while DruckjobId, ConnId and the Auspraegung fields are int.
        /// </summary>
        public short Mandant
        {
            get { return GetValue<short>("Mandant"); }
            set { this["Mandant"] = value; }
        }

        public string UserName
        {
            get { return GetValue<string>("UserName"); }
            set { this["UserName"] = value; }
        }

        public string Kunde
        {
            get { return GetValue<string>("Kunde"); }
            set { this["Kunde"] = value; }
        }

        public string KundeVkPreis
        {
            get { return GetValue<string>("KundeVkPreis"); }
            set { this["KundeVkPreis"] = value; }
        }

        public bool UebernahmeInAdresse
        {
            get { return GetValue<bool>("UebernahmeInAdresse"); }
            set { this["UebernahmeInAdresse"] = value; }
        }

        /// <summary>
        /// AuspraegungId is a single value kept apart from the Von and Bis range fields, and Merge
        /// does not copy it.
        /// </summary>
        public int AuspraegungId
        {
            get { return GetValue<int>("AuspraegungId"); }
            set { this["AuspraegungId"] = value; }
        }

        public string ArtikelnummerVon
        {
            get { return GetValue<string>("ArtikelnummerVon"); }
            set { this["ArtikelnummerVon"] = value; }
        }

        /// <summary>
        /// The Show variants use their own keys, separate from ArtikelnummerVon and
        /// AuspraegungIdVon. Setting one does not change the other, and Merge copies only the
        /// values without Show.
        /// </summary>
        public string ArtikelnummerVonShow
        {
            get { return GetValue<string>("ArtikelnummerVonShow"); }
            set { this["ArtikelnummerVonShow"] = value; }
        }

        public int AuspraegungIdVon
        {
            get { return GetValue<int>("AuspraegungIdVon"); }
            set { this["AuspraegungIdVon"] = value; }
        }

        public int AuspraegungIdVonShow
        {
            get { return GetValue<int>("AuspraegungIdVonShow"); }
            set { this["AuspraegungIdVonShow"] = value; }
        }

        public string ArtikelnummerBis
        {
            get { return GetValue<string>("ArtikelnummerBis"); }
            set { this["ArtikelnummerBis"] = value; }
        }

        public string ArtikelnummerBisShow
        {
            get { return GetValue<string>("ArtikelnummerBisShow"); }
            set { this["ArtikelnummerBisShow"] = value; }
        }

        public int AuspraegungIdBis
        {
            get { return GetValue<int>("AuspraegungIdBis"); }
            set { this["AuspraegungIdBis"] = value; }
        }

        public int AuspraegungIdBisShow
        {
            get { return GetValue<int>("AuspraegungIdBisShow"); }
            set { this["AuspraegungIdBisShow"] = value; }
        }

        /// <summary>
        /// ArtikelgruppeVon and ArtikelgruppeBis form a range pair like the Artikelnummer fields,
        /// while Artikelgruppen is a separate string stored under its own key.
        /// </summary>
        public string ArtikelgruppeVon
        {
            get { return GetValue<string>("ArtikelgruppeVon"); }
            set { this["ArtikelgruppeVon"] = value; }
        }

        public string ArtikelgruppeBis
        {
            get { return GetValue<string>("ArtikelgruppeBis"); }
            set { this["ArtikelgruppeBis"] = value; }
        }

        public string Artikelgruppen
        {
            get { return GetValue<string>("Artikelgruppen"); }
            set { this["Artikelgruppen"] = value; }
        }

        public string ProduktionVariante
        {
            get { return GetValue<string>("ProduktionVariante"); }
            set { this["ProduktionVariante"] = value; }
        }

        public bool NurGrundartikel
        {
            get { return GetValue<bool>("NurGrundartikel"); }
            set { this["NurGrundartikel"] = value; }
        }

        public bool NurStandardEAN
        {
            get { return GetValue<bool>("NurStandardEAN"); }
            set { this["NurStandardEAN"] = value; }
        }

        public bool ChargeSerienNrDrucken
        {
            get { return GetValue<bool>("ChargeSerienNrDrucken"); }
            set { this["ChargeSerienNrDrucken"] = value; }
        }

        public bool FreieChargeSerienNrEingabe
        {
            get { return GetValue<bool>("FreieChargeSerienNrEingabe"); }
            set { this["FreieChargeSerienNrEingabe"] = value; }
        }

        public string Sortierung
        {
            get { return GetValue<string>("Sortierung"); }
            set { this["Sortierung"] = value; }
        }

        public bool DruckSofort
        {
            get { return GetValue<bool>("DruckSofort"); }
            set { this["DruckSofort"] = value; }
        }

        public bool Vorschau
        {
            get { return GetValue<bool>("Vorschau"); }
            set { this["Vorschau"] = value; }
        }

        /// <summary>
        /// Nothing in this class checks the range of Anzahl, so zero or negative values are stored
        /// exactly as given.
        /// </summary>
        public int Anzahl
        {
            get { return GetValue<int>("Anzahl"); }
            set { this["Anzahl"] = value; }
        }

        public string Bericht
        {
            get { return GetValue<string>("Bericht"); }
            set { this["Bericht"] = value; }
        }

        public string Drucker
        {
            get { return GetValue<string>("Drucker"); }
            set { this["Drucker"] = value; }
        }

        /// <summary>
        /// The print flags and the Bericht and Drucker strings are plain stored values. This class
        /// applies no rule linking them to each other.
        /// </summary>
        public bool UebernahmeReportPrinterDef
        {
            get { return GetValue<bool>("UebernahmeReportPrinterDef"); }
            set { this["UebernahmeReportPrinterDef"] = value; }
        }

        public int DruckjobId
        {
            get { return GetValue<int>("DruckjobId"); }
            set { this["DruckjobId"] = value; }
        }

        public int ConnId
        {
            get { return GetValue<int>("ConnId"); }
            set { this["ConnId"] = value; }
        }

        /// <summary>
        /// MengeGesamt and MengeAuswahl are decimals that Merge copies. MengeDifferenz is stored on
        /// its own: this class neither computes it from the other two nor copies it in Merge.
        /// </summary>
        public decimal MengeGesamt
        {
            get { return GetValue<decimal>("MengeGesamt"); }
            set { this["MengeGesamt"] = value; }
        }

        public decimal MengeAuswahl
        {
            get { return GetValue<decimal>("MengeAuswahl"); }
            set { this["MengeAuswahl"] = value; }
        }

        public decimal MengeDifferenz
        {
            get { return GetValue<decimal>("MengeDifferenz"); }
            set { this["MengeDifferenz"] = value; }
        }

        /// <summary>
        /// MengeAufEtikett, ReferenznummerAufEtikett and ReferenzzeichenAufEtikett are stored
        /// values that Merge does not take from item.
        /// </summary>
        public decimal MengeAufEtikett
        {
            get { return GetValue<decimal>("MengeAufEtikett"); }
            set { this["MengeAufEtikett"] = value; }
        }

        public string ReferenznummerAufEtikett
        {
            get { return GetValue<string>("ReferenznummerAufEtikett"); }
            set { this["ReferenznummerAufEtikett"] = value; }
        }

        public string ReferenzzeichenAufEtikett
        {
            get { return GetValue<string>("ReferenzzeichenAufEtikett"); }
            set { this["ReferenzzeichenAufEtikett"] = value; }
        }

        #endregion Properties 

        #region Properties Child (6)

        /// <summary>
        /// Child lists are stored under keys that differ from the property names, for example
        /// ArtikelChargenItems under EtikettendruckChargen. The getter and setter must use the same
        /// key, or a set written through one is not found through the other.
        /// </summary>
        public DataContainerSet<MenuEtikettendruckChargenSerienNrItem> ArtikelChargenItems
        {
            get { return GetChild<DataContainerSet<MenuEtikettendruckChargenSerienNrItem>>("EtikettendruckChargen"); }
            set { SetChild<DataContainerSet<MenuEtikettendruckChargenSerienNrItem>>(value, "EtikettendruckChargen"); }
        }

        public DataContainerSet<MenuEtikettendruckChargenSerienNrItem> ArtikelSeriennummernItems
        {
            get { return GetChild<DataContainerSet<MenuEtikettendruckChargenSerienNrItem>>("EtikettendruckSeriennummern"); }
            set { SetChild<DataContainerSet<MenuEtikettendruckChargenSerienNrItem>>(value, "EtikettendruckSeriennummern"); }
        }

        /// <summary>
        /// The free-input sets hold the same element type as the Chargen and Seriennummern sets, so
        /// the four are told apart only by their keys.
        /// </summary>
        public DataContainerSet<MenuEtikettendruckChargenSerienNrItem> ArtikelChargenItemsFreeInput
        {
            get { return GetChild<DataContainerSet<MenuEtikettendruckChargenSerienNrItem>>("EtikettendruckChargenFreeInput"); }
            set { SetChild<DataContainerSet<MenuEtikettendruckChargenSerienNrItem>>(value, "EtikettendruckChargenFreeInput"); }
        }

        public DataContainerSet<MenuEtikettendruckChargenSerienNrItem> ArtikelSeriennummernItemsFreeInput
        {
            get { return GetChild<DataContainerSet<MenuEtikettendruckChargenSerienNrItem>>("EtikettendruckSeriennummernFreeInput"); }
            set { SetChild<DataContainerSet<MenuEtikettendruckChargenSerienNrItem>>(value, "EtikettendruckSeriennummernFreeInput"); }
        }

        /// <summary>
        /// Unlike the Chargen and Seriennummern sets, the variant list has its own element type.
        /// </summary>
        public DataContainerSet<MenuEtikettendruckVariantenItem> ArtikelVariantenItems
        {
            get { return GetChild<DataContainerSet<MenuEtikettendruckVariantenItem>>("EtikettendruckVarianten"); }
            set { SetChild<DataContainerSet<MenuEtikettendruckVariantenItem>>(value, "EtikettendruckVarianten"); }
        }

        /// <summary>
        /// The setter hands the given set to SetChild under the same key the getter reads, which is
        /// how Merge puts a fresh set onto each of the six lists.
        /// </summary>
        public DataContainerSet<MenuEtikettendruckConfigItem> ConfigItems
        {
            get { return GetChild<DataContainerSet<MenuEtikettendruckConfigItem>>("EtikettendruckConfig"); }
            set { SetChild<DataContainerSet<MenuEtikettendruckConfigItem>>(value, "EtikettendruckConfig"); }
        }

        #endregion Properties Child 
	}
}
