/*
 * Typed wrappers over the key-value storage of DataContainer for recording load carriers
 * (Ladungsträger) and layer separators (Lagentrenner) against a document. Each scalar property
 * reads through GetValue<T> and writes through the indexer under a string key. That key, not the
 * property name, is what ties a value to stored data. LadungstraegerErfassungDataContainer is the
 * root: it holds header fields, two JSON strings and seven child sets registered through GetChild
 * and SetChild. Six of those sets hold LadungstraegerErfassungPositionDataContainer rows and one
 * holds LadungstraegerErfassungVerleihbestandDataContainer rows, and only the root's parameterless
 * constructor creates them.
 */
using System;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers
{

    /// <summary>
    /// Container für Erfassung des Ladungstraegerverleihbestand
    /// </summary>
    public class LadungstraegerErfassungVerleihbestandDataContainer : DataContainer
    {
        /// <summary>
        /// Builds a new, empty stock row whose values are filled in afterwards through the
        /// properties.
        /// </summary>
        public LadungstraegerErfassungVerleihbestandDataContainer() : base()
        {
        }

        /// <summary>
        /// Wraps an existing container element, so the typed properties below read and write that
        /// element's values through base(dc).
        /// </summary>
        public LadungstraegerErfassungVerleihbestandDataContainer(IDataContainerElement dc) : base(dc)
        {
        }

        #region Properties
        /// <summary>
        /// Each property stores under a literal key equal to its own name; if a key string changes,
        /// values written under the old key are no longer found by the getter.
        /// </summary>
        public string Artikel
        {
            get { return GetValue<string>("Artikel"); }
            set { this["Artikel"] = value; }
        }

        public string Matchcode
        {
            get { return GetValue<string>("Matchcode"); }
            set { this["Matchcode"] = value; }
        }

        /// <summary>
        /// Bestand is a decimal, while the position rows count with an int Anzahl, so a stock value
        /// here can hold fractions.
        /// </summary>
        public decimal Bestand
        {
            get { return GetValue<decimal>("Bestand"); }
            set { this["Bestand"] = value; }
        }

        public string Basismengeneinheit
        {
            get { return GetValue<string>("Basismengeneinheit"); }
            set { this["Basismengeneinheit"] = value; }
        }

        /// <summary>
        /// Kennzeichen and Bezeichnung also appear on the position rows and on the root, each
        /// stored separately per container; nothing here keeps them in step.
        /// </summary>
        public string Kennzeichen
        {
            get { return GetValue<string>("Kennzeichen"); }
            set { this["Kennzeichen"] = value; }
        }

        public string Bezeichnung
        {
            get { return GetValue<string>("Bezeichnung"); }
            set { this["Bezeichnung"] = value; }
        }

        /// <summary>
        /// Kept as a plain DateTime rather than a nullable one, so this property cannot itself
        /// express that no movement exists.
        /// </summary>
        public DateTime LetzteBewegung
        {
            get { return GetValue<DateTime>("LetzteBewegung"); }
            set { this["LetzteBewegung"] = value; }
        }

        #endregion
    }

    /// <summary>
    /// Container für Erfassung der Ladungstraeger Position
    /// </summary>
    public class LadungstraegerErfassungPositionDataContainer : DataContainer
    {
        /// <summary>
        /// Same two constructor forms as the stock row: an empty row, or one wrapping an existing
        /// element.
        /// </summary>
        public LadungstraegerErfassungPositionDataContainer() : base()
        {
        }

        public LadungstraegerErfassungPositionDataContainer(IDataContainerElement dc) : base(dc)
        {
        }

        public string Kennzeichen
        {
            get { return GetValue<string>("Kennzeichen"); }
            set { this["Kennzeichen"] = value; }
        }

        public string Bezeichnung
        {
            get { return GetValue<string>("Bezeichnung"); }
            set { this["Bezeichnung"] = value; }
        }

        /// <summary>
        /// Anzahl and Faktor are stored side by side as separate fields; this container does no
        /// arithmetic between them.
        /// </summary>
        public int Anzahl
        {
            get { return GetValue<int>("Anzahl"); }
            set { this["Anzahl"] = value; }
        }
        public decimal Faktor
        {
            get { return GetValue<decimal>("Faktor"); }
            set { this["Faktor"] = value; }
        }

        /// <summary>
        /// Berechnung, Verursacher and VerursacherIntern are short codes that this class stores as
        /// given, without any range check.
        /// </summary>
        public short Berechnung
        {
            get { return GetValue<short>("Berechnung"); }
            set { this["Berechnung"] = value; }
        }

        /// <summary>
        /// Bewegungsart is a free string; no list of allowed values is enforced here.
        /// </summary>
        public string Bewegungsart
        {
            get { return GetValue<string>("Bewegungsart"); }
            set { this["Bewegungsart"] = value; }
        }

        public short Verursacher
        {
            get { return GetValue<short>("Verursacher"); }
            set { this["Verursacher"] = value; }
        }

        public short VerursacherIntern
        {
            get { return GetValue<short>("VerursacherIntern"); }
            set { this["VerursacherIntern"] = value; }
        }
    }


    /// <summary>
    /// Datacontainer für die Erfassung des Ladungstraeger
    /// </summary>
    public class LadungstraegerErfassungDataContainer : DataContainer
    {
        /// <summary>
        /// Creates all seven child sets empty, so a freshly built root can take rows in any of them
        /// at once. Each assignment goes through the property setter and thereby registers the set
        /// via SetChild under its key.
        /// </summary>
        public LadungstraegerErfassungDataContainer() : base()
        {
            #region Ladungstraeger
            LadungstraegerVerleihbestand = new DataContainerSet<LadungstraegerErfassungVerleihbestandDataContainer>();

            LadungstraegerAutomatisch = new DataContainerSet<LadungstraegerErfassungPositionDataContainer>();
            LadungstraegerAbgang = new DataContainerSet<LadungstraegerErfassungPositionDataContainer>();
            LadungstraegerZugang = new DataContainerSet<LadungstraegerErfassungPositionDataContainer>();
            #endregion

            #region Lagentrenner
            LagentrennerAutomatisch = new DataContainerSet<LadungstraegerErfassungPositionDataContainer>();
            LagentrennerAbgang = new DataContainerSet<LadungstraegerErfassungPositionDataContainer>();
            LagentrennerZugang = new DataContainerSet<LadungstraegerErfassungPositionDataContainer>();
            #endregion
        }

        /// <summary>
        /// Creates no child sets itself; the sets are whatever the wrapped element supplies to
        /// GetChild through base(dc).
        /// </summary>
        public LadungstraegerErfassungDataContainer(IDataContainerElement dc) : base(dc)
        {
        }

        /// <summary>
        /// Two separate JSON strings are kept, one for the recording and one for loading; the
        /// container only stores them and never parses either.
        /// </summary>
        public string LadungstraegerErfassungJson
        {
            get { return GetValue<string>("LadungstraegerErfassungJson"); }
            set { this["LadungstraegerErfassungJson"] = value; }
        }

        public string LadungstraegerErfassungLoadJson
        {
            get { return GetValue<string>("LadungstraegerErfassungLoadJson"); }
            set { this["LadungstraegerErfassungLoadJson"] = value; }
        }

        /// <summary>
        /// Document id as an int under the key "BelID".
        /// </summary>
        public int BelID
        {
            get { return GetValue<int>("BelID"); }
            set { this["BelID"] = value; }
        }

        /// <summary>
        /// Erfassungsart and Wirkung are short codes stored without validation.
        /// </summary>
        public short Erfassungsart
        {
            get { return GetValue<short>("Erfassungsart"); }
            set { this["Erfassungsart"] = value; }
        }

        public string Kennzeichen
        {
            get { return GetValue<string>("Kennzeichen"); }
            set { this["Kennzeichen"] = value; }
        }

        public short Wirkung
        {
            get { return GetValue<short>("Wirkung"); }
            set { this["Wirkung"] = value; }
        }

        /// <summary>
        /// Account, customer and supplier numbers with their matchcodes are independent strings;
        /// none is checked against another when set.
        /// </summary>
        public string Kto
        {
            get { return GetValue<string>("Kto"); }
            set { this["Kto"] = value; }
        }

        public string Kunde
        {
            get { return GetValue<string>("Kunde"); }
            set { this["Kunde"] = value; }
        }

        public string KundeMatchcode
        {
            get { return GetValue<string>("KundeMatchcode"); }
            set { this["KundeMatchcode"] = value; }
        }

        public string Lieferant
        {
            get { return GetValue<string>("Lieferant"); }
            set { this["Lieferant"] = value; }
        }

        public string LieferantMatchcode
        {
            get { return GetValue<string>("LieferantMatchcode"); }
            set { this["LieferantMatchcode"] = value; }
        }

        /// <summary>
        /// Canceled and CanceledMessage are independent fields, so setting one does not change the
        /// other.
        /// </summary>
        public bool Canceled
        {
            get { return GetValue<bool>("Canceled"); }
            set { this["Canceled"] = value; }
        }

        public string CanceledMessage
        {
            get { return GetValue<string>("CanceledMessage"); }
            set { this["CanceledMessage"] = value; }
        }

        #region "Ladungstraeger"
        /// <summary>
        /// The child key is the plural "LadungstraegerVerleihbestaende" and does not match the
        /// property name, so any code that reads this child by key must use that spelling.
        /// </summary>
        public DataContainerSet<LadungstraegerErfassungVerleihbestandDataContainer> LadungstraegerVerleihbestand
        {
            get { return GetChild<DataContainerSet<LadungstraegerErfassungVerleihbestandDataContainer>>("LadungstraegerVerleihbestaende"); }
            set { SetChild<DataContainerSet<LadungstraegerErfassungVerleihbestandDataContainer>>(value, "LadungstraegerVerleihbestaende"); }
        }

        /// <summary>
        /// Ladungsträger rows are split into automatic, outgoing (Abgang) and incoming (Zugang)
        /// sets, all using the same position row type.
        /// </summary>
        public DataContainerSet<LadungstraegerErfassungPositionDataContainer> LadungstraegerAutomatisch
        {
            get { return GetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>("LadungstraegerAutomatisch"); }
            set { SetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>(value, "LadungstraegerAutomatisch"); }
        }

        public DataContainerSet<LadungstraegerErfassungPositionDataContainer> LadungstraegerAbgang
        {
            get { return GetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>("LadungstraegerAbgang"); }
            set { SetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>(value, "LadungstraegerAbgang"); }
        }

        public DataContainerSet<LadungstraegerErfassungPositionDataContainer> LadungstraegerZugang
        {
            get { return GetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>("LadungstraegerZugang"); }
            set { SetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>(value, "LadungstraegerZugang"); }
        }

        #endregion

        #region "Lagentrenner"
        /// <summary>
        /// Lagentrenner rows use the same three-way split and row type as the Ladungsträger sets,
        /// each under its own key.
        /// </summary>
        public DataContainerSet<LadungstraegerErfassungPositionDataContainer> LagentrennerAutomatisch
        {
            get { return GetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>("LagentrennerAutomatisch"); }
            set { SetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>(value, "LagentrennerAutomatisch"); }
        }

        public DataContainerSet<LadungstraegerErfassungPositionDataContainer> LagentrennerAbgang
        {
            get { return GetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>("LagentrennerAbgang"); }
            set { SetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>(value, "LagentrennerAbgang"); }
        }

        public DataContainerSet<LadungstraegerErfassungPositionDataContainer> LagentrennerZugang
        {
            get { return GetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>("LagentrennerZugang"); }
            set { SetChild<DataContainerSet<LadungstraegerErfassungPositionDataContainer>>(value, "LagentrennerZugang"); }
        }
        #endregion
    }
}
