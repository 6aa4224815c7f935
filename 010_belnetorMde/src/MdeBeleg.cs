using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using Dapper;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using belnetor.Mde.Properties;

namespace belnetor.Mde
{
    /// <summary>
    /// A base class to save mde documents to mde document tables.
    /// Please be aware of the undocumented van- and Kern-Fields.
    /// <see cref="MdeBelegData.InsertOrUpdateCore"/>
    /// </summary>
    public class MdeBeleg : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Name under which the user-defined fields of this type are looked up; the database
        /// constructor passes it to UserDefinedFieldsProvider.
        /// </summary>
        public override string UserDefinedFieldsClassName => "MDE-Beleg";

        // Misc
        /// <summary>
        /// Sage property
        /// </summary>
        public int AenderungsNr { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public int SessionID { get; set; }
        /// <summary>
        /// SessionID, MachineID and MdeBelID together form the document key;
        /// ToMdeBelegKeyParameterString and CollectionKey combine these three, and AddPosition and
        /// UpdateKeys copy them into every child row.
        /// </summary>
        public long MdeBelID { get; set; }

        public string Standort { get; set; }
        public string Arbeitsplatz { get; set; }
        public string MdeBelegkennzeichen { get; set; }
        public string MdeBelegart { get; set; }
        public string Belegkennzeichen { get; set; }
        public string Belegart { get; set; }

        /// <summary>
        /// Referenz auf den eigentlichen Prißmabeleg
        /// </summary>
        public int? VorgangID { get; set; }

        // Common
        public string Empfaenger { get; set; }

        /// <summary>
        /// Gibt das Datum zurück, an welchem der Beleg erfasst wurde bzw. setzt dieses.
        /// </summary>
        public DateTime? Belegdatum { get; set; }

        /// <summary>
        /// Gibt den Erfasser bzw. legt diesen fest
        /// </summary>
        public string MdeErfasser { get; set; }

        public string Bearbeiter { get; set; }

        // Kostenrechnung
        public string Kostenstelle { get; set; }

        public string Kostentraeger { get; set; }

        public short? Status { get; set; }

        public string StatusBearbeiter { get; set; }

        public DateTime? StatusDatum { get; set; }

        public string Referenznummer { get; set; }
        public int? ReferenzBelID { get; set; }

        // Tbl_Vorgang
        public string ReferenzA0Empfaenger { get; set; }
        public int? ReferenzA1AdressNr { get; set; }
        public string A1Anrede { get; set; }
        public string A1Name1 { get; set; }
        public string A1Name2 { get; set; }
        public string A1Zusatz { get; set; }
        public string A1Strasse { get; set; }
        public string A1PLZ { get; set; }
        public string A1Ort { get; set; }
        public string A1Land { get; set; }
        public string Versandart { get; set; }
        public string Lieferbedingung { get; set; }

        // MDE
        public int? BelIdELBELOR { get; set; }
        /// <summary>
        /// Copied from the document type in the database constructor.
        /// </summary>
        public bool IstSollBeleg { get; set; }
        public string MdeFehler { get; set; }

        /// <summary>
        /// Freitexteingabe in Auftragsverwaltung oder in MDE
        /// </summary>
        public string Memo { get; set; }
        public string Transporteinheit { get; set; }

        /// <summary>
        /// NUR MDE INTERN!! 
        /// Nach Verarbeitung positie
        /// </summary>
        public bool IstVerarbeitet { get; set; }

        public string MdeWarnungen { get; set; }

        /// <summary>
        /// "MDE INTERN. 
        /// NUR MDE INTERN!! Nach Erfassung IstBearbeitet auf true setzen.
        /// </summary>
        public bool IstBearbeitet { get; set; }
        /// <summary>
        /// 13 stellige ILN des Kunden/Lieferanten
        /// </summary>
        public string EmpfaengerILN { get; set; }
        public string Bestellnummer { get; set; }

        /// <summary>
        /// MDE INTERN. 
        /// Schliesst beim Erfassen einer Schüttung eine Transporteinheit.
        /// </summary>
        public bool TransporteinheitSchliessen { get; set; }

        /// <summary>
        /// NUR MDE INTERN!! 
        /// Für welches Device in Bearbeitung
        /// </summary>
        public string InBearbeitung { get; set; }

        public DateTime? Liefertermin { get; set; }

        /// <summary>
        /// Wird für Bausteine WorkFlow.ausfuehrenRangieren, 
        /// WorkFlow.lagerplatzOfUmlagerung, WorkFlow.lagerplatzBeiImport, WorkFlow.lagerSuche benötigt.
        /// Bei ELBELOR eine andere BelID(s.LCMMDE_fnvallagerjob).
        /// </summary>
        public string BelegnummerELBELOR { get; set; }

        /// <summary>
        /// NUR MDE INTERN!! 
        /// </summary>
        public int? LagerjobID { get; set; }

        /// <summary>
        /// NUR MDE INTERN!! 
        /// </summary>
        public int? FaBelID { get; set; }

        /// <summary>
        /// Gibt die Projektnummer zurück bzw. setzt diese.
        /// </summary>
        public string Projektnummer { get; set; }

        /// <summary>
        /// Gibt den Projektnamen zurück bzw. setzt diesen.
        /// </summary>
        public string ProjektMatchcode { get; set; }

        /// <summary>
        /// End or due Date for this document.
        /// </summary>
        public DateTime? Endtermin { get; set; }

        /// <summary>
        /// Gibt die Anzahl der Positionen.
        /// </summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.", false)]
        [SqlIgnorePropertyAttribute()]
        public int? AnzahlPositionen { get; set; }

        public bool IstAutoFreigabe { get; set; }

        public bool IstSammelbeleg { get; set; }

        public string ReferenzTyp { get; set; }

        public int? FarbeID { get; set; }

        public string FarbeIDHex { get; set; }

        public int? DefaultZiellagerplatzID { get; set; }

        public string Matchcode { get; set; }

        [Obsolete("This property is obsolete. Not used in MDE.Next.", false)]
        public byte[] Unterschrift { get; set; }

        [Obsolete("This property is obsolete. Not used in MDE.Next.", false)]
        public string UnterschriftFormat { get; set; }

        /// <summary>
        /// Gibt das Jahr des Belegdatums
        /// </summary>
        public short? Belegjahr { get; set; }

        public decimal? MdeErfassungDauer { get; set; }

        public DateTime? MdeErfassungBeginn { get; set; }

        public DateTime? MdeErfassungEnde { get; set; }

        public string ReferenzMachineId { get; set; }

        public int? ReferenzSessionId { get; set; }

        public long? ReferenzMdeBelId { get; set; }

        public short? ZielbelegDrucken { get; set; }

        /// <summary>
        /// Gibt die Anzahl der Elemente
        /// </summary>
        [Obsolete("This property is obsolete. Not used in MDE.Next.", false)]
        [SqlIgnorePropertyAttribute()]
        public int? AnzahlGesamtElemente { get; set; }

        public int? LagerPlatzID { get; set; }

        public int? PalettenDruckJobId { get; set; }

        public DateTime? VerarbeitetStartdatum{ get; set; }
        public DateTime? VerarbeitetEndedatum { get; set; }
        public DateTime? GedrucktStartdatum { get; set; }
        public DateTime? GedrucktEndedatum { get; set; }

        /// <summary>
        /// Platzhalter property für die Spalte rowguid
        /// </summary>
        [SqlIgnorePropertyAttribute()]
        public Guid RowGuid { get; set; }
        public short SperrStatus { get; set; }
        /// <summary>
        /// Scan mode of the document; a MemberwiseClone copy keeps the same value.
        /// </summary>
        public MdeBelegScanMode ScanModus { get; set; }
        /// <summary>
        /// PK for concurrency access.
        /// </summary>
        [SqlIgnorePropertyAttribute()]
        public string CollectionKey => $"{SessionID}:{MachineID}:{MdeBelID}";

        [SqlIgnorePropertyAttribute()]
        public decimal BelegRowVersion { get; set; }

        [SqlIgnorePropertyAttribute()]
        public bool IgnoreSetStatusVerarbeitet { get; set; }

        // Child
        [SqlIgnorePropertyAttribute()]
        public List<MdeBelegLadungstraeger> Ladungstraeger { get; set; } = new List<MdeBelegLadungstraeger>();

        /// <summary>
        /// Holds only top-level positions; sub-positions hang below them in SubPositionen, so use
        /// PositionenFlattern to reach every line.
        /// </summary>
        [SqlIgnorePropertyAttribute()]
        public List<MdeBelegPosition> Positionen { get; set; } = new List<MdeBelegPosition>();

        [SqlIgnorePropertyAttribute()]
        public List<MdeBelegeEigenschaft> Eigenschaften { get; set; } = new List<MdeBelegeEigenschaft>();

        [SqlIgnorePropertyAttribute()]
        public List<MdeBelegBild> Bilder { get; set; } = new List<MdeBelegBild>();

        /// <summary>
        /// Source for MdeFehler and MdeWarnungen via SynchErrors and for the IstVerarbeitet check.
        /// </summary>
        [SqlIgnorePropertyAttribute()]
        public ErrorCollection Errors { get; set; } = new ErrorCollection();

        /// <summary>
        /// Initialisiert eine neue Instanz der MdeBeleg Klasse.
        /// </summary>
        public MdeBeleg()
        {
        }

        /// <summary>
        /// Loads the document type first; if no row exists for mdeKennzeichen it throws before any
        /// property is set. Belegjahr comes from the argument, not from Belegdatum, so the two can
        /// differ.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1")]
        public MdeBeleg(IDbConnection conn, IDbTransaction trans, short manId, string mdeKennzeichen, short belegjahr)
        {
            // The lookup result fills the type name, default document kind, target and collective
            // flags below.
            var belegart = MdeBelegartData.Get(conn, trans, mdeKennzeichen) ?? throw new Exception(string.Format(Resources.ErrorInitBelegart, mdeKennzeichen));

            Mandant = manId;
            MdeBelegkennzeichen = mdeKennzeichen;
            MdeBelegart = belegart.Bezeichnung;
            Belegkennzeichen = belegart.StandardBelegartKennzeichen;
            Belegart = belegart.StandardBelegartBezeichnung;
            IstSollBeleg = belegart.IstSollBeleg;
            IstSammelbeleg = belegart.IstSammelbeleg;
            Belegjahr = belegjahr;
            // Local time of construction, not the scan time on the device.
            Belegdatum = DateTime.Now;
            // Without this the instance carries no user-defined fields of this class.
            UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, UserDefinedFieldsClassName);
        }

        /// <summary>
        /// Gibt die Zeichenfolgendarstellung des objekts zurück.
        /// </summary>
        /// <returns>Zeichenfolgendarstellung des objekts</returns>
        public string ToMdeBelegKeyParameterString() => $"MachineID:={MachineID}; SessionID:={SessionID}; MdeBelID:={MdeBelID}";

        /// <summary>
        /// Erstellt einen tiefe oder flache Kopie des actual objects.
        /// </summary>
        /// <param name="deep">Gibt an ob eine deep copy erstellt werden soll.</param>
        /// <returns>Eine Kopie dieser Instanz</returns>
        public MdeBeleg Clone(bool deep)
        {
            // Gibt Kopie dieses Formulars zurück (Memberwisecopy)
            var mdeBeleg = (MdeBeleg)MemberwiseClone();
            // MemberwiseClone copies references only; the user-defined fields are cloned and the
            // child lists replaced so the copy never shares a collection with the original.
            mdeBeleg.UserDefinedFields = UserDefinedFields.Clone();
            mdeBeleg.Ladungstraeger = new List<MdeBelegLadungstraeger>();
            mdeBeleg.Positionen = new List<MdeBelegPosition>();
            mdeBeleg.Eigenschaften = new List<MdeBelegeEigenschaft>();
            mdeBeleg.Bilder = new List<MdeBelegBild>();

            // A flat copy has empty child lists, not the original's children.
            if (!deep)
                return mdeBeleg;

            foreach (var item in Ladungstraeger)
                mdeBeleg.Ladungstraeger.Add(item.Clone());

            // Positions are cloned with the new document, so each copied position gets the copy as
            // its parent.
            foreach (var item in Positionen)
                mdeBeleg.Positionen.Add(item.Clone(mdeBeleg));

            foreach (var item in Eigenschaften)
                mdeBeleg.Eigenschaften.Add(item.Clone());

            foreach (var item in Bilder)
                mdeBeleg.Bilder.Add(item.Clone());

            return mdeBeleg;
        }

        /// <summary>
        /// Walks depth-first, each position before its sub-positions. Example: A with sub A1, then
        /// B, yields A, A1, B. Runs lazily, and recursion depth equals the nesting depth.
        /// </summary>
        IEnumerable<MdeBelegPosition> Flattern(IEnumerable<MdeBelegPosition> positions)
        {
            foreach (var item in positions)
            {
                yield return item;
                foreach (var subItem in Flattern(item.SubPositionen))
                    yield return subItem;
            }
        }

        public IEnumerable<MdeBelegPosition> PositionenFlattern() => Flattern(Positionen);

        /// <summary>
        /// Copies the document keys at the time of the call; if MdeBelID, SessionID or MachineID
        /// change afterwards, UpdateKeys has to run again. A new position is created when none is
        /// given, and it is added to the top level only.
        /// </summary>
        public MdeBelegPosition AddPosition(MdeBelegPosition pos = null)
        {
            pos = pos ?? new MdeBelegPosition();
            pos.Parent = this;
            pos.MdeBelID = MdeBelID;
            pos.SessionID = SessionID;
            pos.MachineID = MachineID;

            Positionen.Add(pos);
            return pos;
        }

        /// <summary>
        /// Synchronsiert die MDE properties MdeFehler und MdeWarnungen.
        /// </summary>
        internal void SynchErrors()
        {
            // Overwrites both text fields from the current error collection; an empty collection
            // yields whatever the summary methods return for no entries.
            MdeFehler = Errors.GetErrorsDescriptionSummary();
            MdeWarnungen = Errors.GetWarningsDescriptionSummary();

            // Eine Ebene tiefer an die Positionen weiterreichen
            foreach (var item in Positionen)
                item.SynchErrors();
        }

        /// <summary>
        /// Update the referenced table keys
        /// </summary>
        public void UpdateKeys()
        {
            // Each position's pictures, taken by its keys before any of them change, so they follow
            // the position when it is renumbered below; a position without an id has none yet.
            var positionenBilder = PositionenFlattern().Select(p => p.MdeBelPosID == 0 ? new List<MdeBelegBild>() : p.Bilder).ToList();

            // Eigenschaften
            foreach (var e in Eigenschaften)
            {
                e.Mandant = Mandant;
                e.MdeBelID = MdeBelID;
                e.MachineID = MachineID;
                e.SessionID = SessionID;
                e.AenderungsNr = AenderungsNr;
            }

            // Bilder
            foreach (var e in Bilder)
            {
                e.Mandant = Mandant;
                e.MdeBelID = MdeBelID;
                e.MachineID = MachineID;
                e.SessionID = SessionID;
                e.AenderungsNr = AenderungsNr;
            }

            // Ladungstraeger
            foreach (var lt in Ladungstraeger)
            {
                lt.Mandant = Mandant;
                lt.MdeBelID = MdeBelID;
                lt.MachineID = MachineID;
                lt.SessionID = SessionID;
                lt.AenderungsNr = AenderungsNr;
            }

            // Positionen
            var posId = 0;
            // Numbers every position across the whole tree in flattened order, starting at 1 on
            // each call. Example: A, A1, B get 1, 2, 3, so calling again after inserting or
            // removing lines renumbers all of them.
            foreach (var pos in PositionenFlattern())
            {
                posId++;
                pos.Mandant = Mandant;
                pos.MdeBelPosID = posId;
                positionenBilder[posId - 1].ForEach(b => b.MdeBelPosID = posId);
                // PosIndex always equals MdeBelPosID after this method.
                pos.PosIndex = posId;
                pos.MdeBelID = MdeBelID;
                pos.MachineID = MachineID;
                pos.SessionID = SessionID;
                pos.AenderungsNr = AenderungsNr;

                pos.RowGuid = Guid.NewGuid();
                // Runs after this position's own keys are set, so its children receive the updated
                // values.
                pos.UpdateKeys();
            }
        }

        /// <summary>
        /// Refreshes the IstVerarbeitet property
        /// </summary>
        /// <param name="autoverarbeiten"></param>
        public void RefreshIstVerarbeitet(bool autoverarbeiten) => IstVerarbeitet = Errors.CountErrors <= 0 && (!autoverarbeiten || Errors.CountWarnings <= 0);
    }
}
