// Stand-in for the Renlarex host: the document engine's sales/purchase document (Renlarex.OfficeLine.Wawi.BelegEngine.Beleg).
// A document is a row of KHKVKBelege (sales) or KHKEKBelege (purchase) with its positions in KHK?KBelegePositionen:
// Load reads them, Save writes them (a new document draws BelID and Belegnummer from USysTan), Transform builds a
// target document of another type from a source document with the source's header and positions.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{

    public enum Belegherkunft { Erfassung = 0, Transformation = 1, Import = 2 }

    public enum Angebotsstatus { Unbearbeitet = 0, Angenommen = 1, Abgelehnt = 2 }

    /// <summary>Values the document hands to the data service (proxy) client.</summary>
    public class BelegDataServiceTransfer
    {
        public bool IstBearbeitbar { get; set; }
        public DateTime RAVVertragsbeginn { get; set; }
        public DateTime RAVVertragsende { get; set; }
        public bool RAVUeberbuchbar { get; set; }
        public int AnzZubehoerLoeschen { get; set; }
        public int AnzTextposLoeschen { get; set; }
        public int VKUrsprungsHandleGeloescht { get; set; }
        public string VKProjektnummerErfassung { get; set; }
        public bool HatSteuerAenderung { get; set; }
        public bool IstBelegUebernahmeMoeglich { get; set; }
        public bool IstBelegLoeschenMoeglich { get; set; }
        public bool IstBelegInfodruckMoeglich { get; set; }
        public bool IstParkenMoeglich { get; set; }
        public bool IstBelegRabatteBearbeitenMoeglich { get; set; }
        public bool HatZession { get; set; }
        public bool HatRCPosUeberUnterschreitung { get; set; }
        public bool HatAZV { get; set; }
        public short VKKundenAdressenSuchen { get; set; }
        public bool TrotzWarnungenSpeichern { get; set; }
        public string KennzeichenAnzeige { get; set; }
        public bool IstPelriroLoeschbar { get; set; }
        public short EmpfaengerTyp { get; set; }
        public short BelegartwechselMode { get; set; }
        /// <summary>The save state the document had when the entry opened it: new, or saved before (set by Load).</summary>
        public BelegSpeicherstatus SpeicherstatusOld { get; set; }
        /// <summary>The document is being taken over from its reference document (a transformation), set by the engine.</summary>
        public bool IstBeleguebernahme { get; set; }
    }

    /// <summary>A process (Vorgang) the document belongs to.</summary>
    public class BelegVorgangItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public int VorID { get; set; }
        public int Handle { get => VorID; set => VorID = value; }
        public string Projektnummer { get; set; }
        public string VKProjektnummer { get => Projektnummer; set => Projektnummer = value; }
        public bool IstErfuellt { get; set; }
    }

    /// <summary>The project of a document.</summary>
    public class BelegProjekt
    {
        public string Projektnummer { get; set; }
    }

    public class Beleg : System.IDisposable
    {
        /// <summary>Releases the document (nothing is held open here).</summary>
        public void Dispose() { }
        /// <summary>Progress and status of long document work (015 forwards them to its caller; the stand-in shows none).</summary>
        public event System.EventHandler<TaskMeterInitEventArgs> MeterInit;
        public event System.EventHandler<TaskMeterUpdateEventArgs> MeterUpdate;
        public event System.EventHandler MeterRemove;
        public event System.EventHandler<TaskStatusSetEventArgs> StatusSet;
        public event System.EventHandler StatusReset;
        /// <summary>The document is edited through the data service (the host's private flag; 052 sets it by reflection).</summary>
        private bool _isDataService;

        public Beleg(Mandant mandant, Erfassungsart erfassungsart) : this(mandant, erfassungsart, false) { }
        public Beleg(Mandant mandant, Erfassungsart erfassungsart, bool mitDataService)
        {
            Mandant = mandant;
            Erfassungsart = erfassungsart;
            MitDataService = mitDataService;
            _isDataService = mitDataService;
            Positionen = new BelegPositionCollection(this);
            Belegdatum = DateTime.Today;
        }
        public Beleg(Mandant mandant, Erfassungsart erfassungsart, ErrorOutput errors, bool mitDataService) : this(mandant, erfassungsart, mitDataService) { }

        public Mandant Mandant { get; }
        public Erfassungsart Erfassungsart { get; }
        public bool MitDataService { get; }
        public bool SetHandles { get; set; } = true;
        public bool SetPreisData { get; set; } = true;

        internal string Table => Erfassungsart == Erfassungsart.Verkauf ? "ELBELORVKBelege" : "ELBELOREKBelege";
        internal string PositionTable => Table + "Positionen";

        public int Handle { get; set; }
        /// <summary>The goods-receipt bin of the document (015 sets it from GARRITIX property belnetorLagerplatzBeleg).</summary>
        public int LagerplatzHandleWareneingangslager { get; set; }
        /// <summary>The info blocks printed on partial / final invoices (015 copies them from the reference document).</summary>
        public string VKTeilrechnungsdruckInfoBlocks { get; set; }
        public string VKSchlussrechnungsdruckInfoBlocks { get; set; }
        public int HandleNew => Handle;
        public int VorgangsHandleNew => VorgangsHandle;
        public int Belegnummer { get; set; }
        public string Kennzeichen => Belegart?.Kennzeichen;
        /// <summary>Saved: the document was loaded from or written to the database.</summary>
        public BelegSpeicherstatus Speichermode { get; set; }
        public BelegSpeicherstatus Speicherstatus => Speichermode;
        public string Bezeichnung => Belegart?.Bezeichnung;
        public BelegProjekt Projekt => new BelegProjekt { Projektnummer = VKProjektnummer };
        public string BelegnummerFormatiert => Belegnummer.ToString(CultureInfo.InvariantCulture);
        public Belegart Belegart { get; set; }
        public DateTime Belegdatum { get; set; }
        public short Belegjahr { get; set; }
        public int Periode { get; set; }
        public string A0Konto { get; set; }
        public int A0AnsprechpartnerHandle { get; set; }
        public int A1AnsprechpartnerHandle { get; set; }
        public int RechnungAnsprechpartnerHandle { get; set; }
        public string VKRechnungsempfaenger { get; set; }
        public int VKA0AdressNummer { get; set; }
        public int EKA0AdressNummer { get; set; }
        public int VKEinmalDebitorAdressNummer { get; set; }
        public bool VKIstA0Einmalkunde { get; set; }
        public bool VKIstInteressent { get; set; }
        public string Kontogruppe { get; set; }
        public string Bearbeiter { get; set; }
        public string Sprache { get; set; } = "D";
        public string Wkz { get; set; } = "EUR";
        public decimal Fremdwaehrungskurs { get; set; } = 1m;
        public DateTime Liefertermin { get; set; }
        public DateTime StatusDatum { get; set; }
        public int Lieferwoche { get; set; }
        public short Lieferinfo { get; set; }
        public decimal Bruttobetrag { get; set; }
        public decimal Rabatt1 { get; set; }
        public decimal Rabatt2 { get; set; }
        public decimal Rabatt3 { get; set; }
        public decimal Rabattbetrag1 { get; set; }
        public decimal Rabattbetrag2 { get; set; }
        public decimal Rabattbetrag3 { get; set; }
        public bool HatAbsolutrabatt1 { get; set; }
        public bool HatAbsolutrabatt2 { get; set; }
        public bool HatAbsolutrabatt3 { get; set; }
        public bool HatFolgebeleg { get; set; }
        public int HandleReferenzbeleg { get; set; }
        /// <summary>How many documents this one refers to: the one of HandleReferenzbeleg, or none.</summary>
        public int BelegHandleReferenzbelegeCount => HandleReferenzbeleg != 0 ? 1 : 0;
        public int VorgangsHandle { get; set; }
        public BelegVorgangItem Hauptvorgang { get; set; } = new BelegVorgangItem();
        public string HauptvorgangsMatchcode { get; set; }
        public List<BelegVorgangItem> Vorgaenge { get; } = new List<BelegVorgangItem>();
        public int AnzahlBelegeVorgang { get; set; }
        public int AnzahlBelegeProjekt { get; set; }
        public int VKAnzahlBelegeVorgangGG { get; set; }
        public Belegherkunft BelegHerkunft { get; set; }
        public int FibuHandle { get; set; }
        public int VKFibuHandleWarenbestand { get; set; }
        public int VKFibuHandleWareneinsatz { get; set; }
        public int VKFibuHandleVerrechneteAnzahlung { get; set; }
        public int VKFibuHandleVerrechneteAnzahlungOhneLeistung { get; set; }
        public int VKFibuHandleVAROhneLeistungFremdwaehrung { get; set; }
        public DateTime VKGueltigkeitsdauer { get; set; }
        public bool VKHatKommissionierungsfreigabe { get; set; }
        public bool VKHatProjektMitSchlussRE { get; set; }
        public bool VKIstSchlussrechnungInErfassung { get; set; }
        public bool VKIstStornoAnzahlungsrechnung { get; set; }
        public bool VKIstStornoSchlussrechnung { get; set; }
        public ProjektEKPreisSetting VKProjektEKPreisfindung { get; set; }
        public string VKProjektnummer { get; set; }
        public int VKBelegHandleVorverkaufsbeleg { get; set; }
        public Angebotsstatus VKAngebotsstatus { get; set; }
        public bool GetKommissionierung { get; set; }
        public LagerJob LagerJob { get; set; }
        public BelegPositionCollection Positionen { get; set; }
        public DateTime Valutadatum { get; set; }
        /// <summary>The document type is a framework-contract (RAV) type; the stand-in knows none.</summary>
        public bool IstRavBelegart() => false;
        public bool IstVorverkaufsbeleg { get; set; }
        /// <summary>The document type holds framework-contract master data (RAV); the stand-in knows none.</summary>
        public bool IstRavStammdatenBelegart() => false;

        /// <summary>The delivery address (A1) from the address with this number.</summary>
        public void SetLieferadresse(int adresse)
        {
            A1AdressNummer = adresse;
            var item = Mandant.MainDevice.Entities.Adressen.GetItem(adresse, Mandant.Id);
            if (item != null) A1Name1 = item.Name1 ?? string.Empty;
        }
        public int VKUrsprungsHandleTemporaer { get; set; }

        /// <summary>A new temporary origin handle (negative, below every one in the document) in VKUrsprungsHandleTemporaer;
        /// the engine calls it privately, 048 through reflection.</summary>
        private void VKNewTempUrsprungsHandle()
            => VKUrsprungsHandleTemporaer = Math.Min(Math.Min(0, VKUrsprungsHandleTemporaer), Positionen.Select(p => p.VKUrsprungsHandle).DefaultIfEmpty(0).Min()) - 1;

        /// <summary>The number for a new position of the type at <paramref name="reihenfolge"/>: one more than the highest number so far.</summary>
        public string GetNextPositionnumber(Positionstyp positionstyp, int reihenfolge, bool einfuegen = false)
            => (Positionen.Select(p => int.TryParse(p.Positionsnummer, out var n) ? n : 0).DefaultIfEmpty(0).Max() + 1).ToString(CultureInfo.InvariantCulture);
        public BelegZkdCollection ZKDs { get; set; } = new BelegZkdCollection();
        public BelegZuschlagCollection Zuschlaege { get; set; } = new BelegZuschlagCollection();
        public BelegStaffelrabattCollection Staffelrabatte { get; set; } = new BelegStaffelrabattCollection();
        public ApplicationStateInfo Errors { get; set; } = new ApplicationStateInfo();
        public ParameterBag Bag { get; } = new ParameterBag();
        public ParameterBag GarritixProperties { get; set; } = new ParameterBag();
        /// <summary>Saved positions removed from the document (deleted on save).</summary>
        public List<BelegPosition> PositionenDeleted { get; } = new List<BelegPosition>();
        public BelegDataServiceTransfer DataServiceTransfer { get; } = new BelegDataServiceTransfer();

        private IDbCommand Command(string sql, params object[] nameValues)
        {
            var cmd = Mandant.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand();
            cmd.Transaction = Mandant.MainDevice.ConnectionAdoNet.RealTransaction;
            cmd.CommandText = sql;
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
            {
                var p = cmd.CreateParameter();
                p.ParameterName = (string)nameValues[i];
                p.Value = nameValues[i + 1] ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            return cmd;
        }

        private bool ObjectExists(string name)
        {
            using (var cmd = Command("SELECT OBJECT_ID(@name)", "name", name))
            {
                var v = cmd.ExecuteScalar();
                return v != null && !(v is DBNull);
            }
        }

        /// <summary>The next number of the table's counter (USysTan) that no row of the company uses yet.</summary>
        private int NewId(string table, string column)
        {
            while (true)
            {
                var id = Mandant.MainDevice.GetTan(table, Mandant.Id);
                using (var cmd = Command("SELECT COUNT(*) FROM " + table + " WHERE Mandant = @man AND " + column + " = @id", "man", Mandant.Id, "id", id))
                    if (Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) == 0) return id;
            }
        }

        /// <summary>Updates the row with the key, or inserts it when there is none.</summary>
        private void Upsert(string table, object[] key, params object[] nameValues)
        {
            var all = key.Concat(nameValues).ToArray();
            var sets = Enumerable.Range(0, nameValues.Length / 2).Select(i => (string)nameValues[2 * i] + " = @" + (string)nameValues[2 * i]);
            var where = Enumerable.Range(0, key.Length / 2).Select(i => (string)key[2 * i] + " = @" + (string)key[2 * i]);
            using (var upd = Command("UPDATE " + table + " SET " + string.Join(", ", sets) + " WHERE " + string.Join(" AND ", where), all))
                if (upd.ExecuteNonQuery() > 0) return;
            var names = Enumerable.Range(0, all.Length / 2).Select(i => (string)all[2 * i]).ToList();
            using (var ins = Command("INSERT INTO " + table + " (" + string.Join(", ", names) + ") VALUES (" + string.Join(", ", names.Select(n => "@" + n)) + ")", all))
                ins.ExecuteNonQuery();
        }

        private static T Get<T>(IDataRecord r, string name, T def = default(T))
        {
            for (int i = 0; i < r.FieldCount; i++)
                if (string.Equals(r.GetName(i), name, StringComparison.OrdinalIgnoreCase))
                    return r.IsDBNull(i) ? def : (T)Convert.ChangeType(r.GetValue(i), Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T), CultureInfo.InvariantCulture);
            return def;
        }

        /// <summary>The user-field type of a column of the type <paramref name="t"/>.</summary>
        private static UserDefinedFieldType FieldTyp(Type t)
            => t == typeof(string) ? UserDefinedFieldType.Text : t == typeof(short) || t == typeof(bool) ? UserDefinedFieldType.SmallNumber
               : t == typeof(int) || t == typeof(long) ? UserDefinedFieldType.Number : t == typeof(DateTime) ? UserDefinedFieldType.Dates : UserDefinedFieldType.Price;

        /// <summary>Reads document <paramref name="handle"/> with its positions; false when it does not exist.</summary>
        public bool Load(int handle)
        {
            using (var cmd = Command("SELECT * FROM " + Table + " WHERE Mandant = @man AND BelID = @id", "man", Mandant.Id, "id", handle))
            using (var r = cmd.ExecuteReader())
            {
                if (!r.Read())
                {
                    Errors.AppendError(25020, "Beleg (ID='" + handle + "') nicht gefunden.");
                    return false;
                }
                Handle = handle;
                Speichermode = BelegSpeicherstatus.Gespeichert;
                DataServiceTransfer.SpeicherstatusOld = BelegSpeicherstatus.Gespeichert;
                Belegnummer = Get<int>(r, "Belegnummer");
                Belegdatum = Get(r, "Belegdatum", DateTime.Today);
                Belegjahr = Get<short>(r, "Belegjahr");
                Periode = Get<int>(r, "Periode");
                A0Konto = Get<string>(r, "A0Empfaenger");
                VKRechnungsempfaenger = Get<string>(r, "A0Empfaenger");
                VorgangsHandle = Get<int>(r, "VorID");
                HandleReferenzbeleg = Get<int>(r, "ReferenzBelID");
                Bearbeiter = Get<string>(r, "Bearbeiter");
                Liefertermin = Get(r, "Liefertermin", DateTime.MinValue);
                StatusDatum = Get(r, "StatusDatum", DateTime.MinValue);
                Bruttobetrag = Get<decimal>(r, "Bruttobetrag");
                FibuHandle = Get<int>(r, "FibuTan");
                VKIstInteressent = Get<short>(r, "Interessent") != 0;
                VKHatKommissionierungsfreigabe = Get<short>(r, "Kommissionierungsfreigabe") != 0;
                Wkz = Get(r, "WKz", "EUR");
                Belegart = new Belegarten(Mandant).Belegart(Mandant, Erfassungsart, Get<string>(r, "Belegkennzeichen"));
                // the addresses (A0 recipient, A1 delivery), taxation and footer text, where the table has them
                A0Anrede = Get(r, "A0Anrede", string.Empty);
                A0Name1 = Get(r, "A0Name1", string.Empty);
                A0Name2 = Get(r, "A0Name2", string.Empty);
                A0Zusatz = Get(r, "A0Zusatz", string.Empty);
                A0Strasse = Get(r, "A0Strasse", string.Empty);
                A0Postleitzahl = Get(r, "A0PLZ", string.Empty);
                A0Ort = Get(r, "A0Ort", string.Empty);
                A0Land = Get(r, "A0Land", string.Empty);
                if (Erfassungsart != Erfassungsart.Verkauf) EKA0AdressNummer = Get<int>(r, "A0AdressNr");
                A1AdressNummer = Get<int>(r, "A1AdressNr");
                A1Anrede = Get(r, "A1Anrede", string.Empty);
                A1Name1 = Get(r, "A1Name1", string.Empty);
                A1Name2 = Get(r, "A1Name2", string.Empty);
                A1Zusatz = Get(r, "A1Zusatz", string.Empty);
                A1Strasse = Get(r, "A1Strasse", string.Empty);
                A1Postleitzahl = Get(r, "A1PLZ", string.Empty);
                A1Ort = Get(r, "A1Ort", string.Empty);
                A1Land = Get(r, "A1Land", string.Empty);
                A2Land = Get(r, "A2Land", string.Empty);
                Besteuerung = Get<short>(r, "Besteuerung");
                Fusstext = Get(r, "Fusstext", string.Empty);
                Versand = Get(r, "Versand", string.Empty);
                for (int i = 0; i < r.FieldCount; i++)
                    if (r.GetName(i).StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                        UserProperty[r.GetName(i)] = r.IsDBNull(i) ? null : r.GetValue(i);
            }
            Hauptvorgang = new BelegVorgangItem { Mandant = Mandant.Id, BelID = Handle, VorID = VorgangsHandle };
            Vorgaenge.Clear();
            using (var cmd = Command("SELECT VorID FROM " + Table + "Vorgaenge WHERE Mandant = @man AND BelID = @id", "man", Mandant.Id, "id", handle))
            using (var r = cmd.ExecuteReader())
                while (r.Read()) Vorgaenge.Add(new BelegVorgangItem { Mandant = Mandant.Id, BelID = handle, VorID = Convert.ToInt32(r.GetValue(0), CultureInfo.InvariantCulture) });
            Positionen.Clear();
            using (var cmd = Command("SELECT * FROM " + PositionTable + " WHERE Mandant = @man AND BelID = @id ORDER BY Position, BelPosID", "man", Mandant.Id, "id", handle))
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                {
                    var pos = new BelegPosition(this)
                    {
                        Handle = Get<int>(r, "BelPosID"),
                        BelegHandle = handle,
                        Positionsnummer = Get<string>(r, "Position"),
                        Positionstyp = (Positionstyp)Get<int>(r, "Positionstyp", (int)Positionstyp.Artikel),
                        Artikelnummer = Get<string>(r, "Artikelnummer"),
                        AuspraegungsHandle = Get<int>(r, "AuspraegungID"),
                        Bezeichnung1 = Get<string>(r, "Bezeichnung1"),
                        Langtext = Get<string>(r, "Langtext"),
                        Dimensionstext = Get(r, "Dimensionstext", string.Empty),
                        AuspraegungText = Get<string>(r, "AuspraegungText"),
                        SollEinzelpreis = Get<decimal>(r, "SollEinzelpreis"),
                        Mengeneinheit = Get<string>(r, "Mengeneinheit"),
                        Menge = Get<decimal>(r, "Menge"),
                        MengeBasis = Get<decimal>(r, "MengeBasis"),
                        Einzelpreis = Get<decimal>(r, "Einzelpreis"),
                        Gesamtpreis = Get<decimal>(r, "Gesamtpreis"),
                        VorgangspositionsHandle = Get<int>(r, "VorPosID"),
                        HandleReferenz = Get<int>(r, "ReferenzBelPosID"),
                        Liefertermin = Get(r, "Liefertermin", DateTime.MinValue),
                        IstErledigt = Get<short>(r, "IstErledigt") != 0,
                        Steuercode = Get<short>(r, "Steuercode"),
                        Stuecklistentyp = (Stuecklistentyp)Get<short>(r, "Stuecklistentyp")
                    };
                    // the user fields with the type of their column
                    for (int i = 0; i < r.FieldCount; i++)
                        if (r.GetName(i).StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                            pos.UserProperties.Add(new UserDefinedField(r.GetName(i), r.GetName(i), 0, false, FieldTyp(r.GetFieldType(i)), true, null) { Value = r.IsDBNull(i) ? null : r.GetValue(i) });
                    Positionen.Add(pos);
                }
            foreach (var pos in Positionen) pos.LoadArtikelEinheiten();
            // the stock places of the positions (purchase documents: KHKEKBelegePositionenLager)
            if (ObjectExists(PositionTable + "Lager"))
                foreach (var pos in Positionen)
                    using (var cmd = Command("SELECT PlatzID, Menge, MengeBasis FROM " + PositionTable + "Lager WHERE Mandant = @man AND BelPosID = @pos", "man", Mandant.Id, "pos", pos.Handle))
                    using (var r = cmd.ExecuteReader())
                        while (r.Read())
                        {
                            pos.Lagerplatz = pos.Lagerplatz ?? new LagerPositionCollection();
                            pos.Lagerplatz.Add(new LagerPosition { PlatzHandle = Get<int>(r, "PlatzID"), Menge = Get<decimal>(r, "Menge"), MengeBasis = Get<decimal>(r, "MengeBasis") });
                        }
            // the parts-list lines of the positions (KHKVKBelegeStuecklisten)
            var stuecklistenTable = Table.Replace("ELBELOR", "KHK") + "Stuecklisten";
            if (ObjectExists(stuecklistenTable))
                foreach (var pos in Positionen)
                    using (var cmd = Command("SELECT * FROM " + stuecklistenTable + " WHERE Mandant = @man AND BelPosID = @pos ORDER BY BelPosStID", "man", Mandant.Id, "pos", pos.Handle))
                    using (var r = cmd.ExecuteReader())
                        while (r.Read())
                            pos.Stueckliste.Add(new BelegStueckliste { Parent = pos, Handle = Get<int>(r, "BelPosStID"), BelegHandle = handle, PositionsHandle = pos.Handle,
                                Artikelnummer = Get<string>(r, "Artikelnummer"), AuspraegungsHandle = Get<int>(r, "AuspraegungID"), MengeBasis = Get<decimal>(r, "MengeBasis"),
                                MengeFaktor = Get<decimal>(r, "MengeFaktor"), Bezeichnung1 = Get(r, "Bezeichnung1", string.Empty), Bezeichnung2 = Get(r, "Bezeichnung2", string.Empty),
                                MengeneinheitBasis = Get(r, "MengeBasiseinheit", string.Empty), MengeBasisNks = Get<short>(r, "MengeBasisNKS", 3), Einzelpreis = Get<decimal>(r, "Einzelpreis"),
                                Gesamtpreis = Get<decimal>(r, "Gesamtpreis"), Preiseinheit = Get<int>(r, "Preiseinheit"), Referenz = Get<int>(r, "Referenz"), Sortierung = Get<int>(r, "Sortierung"),
                                Stuecklistentyp = (Stuecklistentyp)Get<short>(r, "StuecklistenTyp") });
            // the batches of the positions (KHKVKBelegePositionenChargen / KHKEKBelegePositionenChargen), on the first stock place
            var chargenTable = Table.Replace("ELBELOR", "KHK") + "PositionenChargen";
            if (ObjectExists(chargenTable))
                foreach (var pos in Positionen)
                    using (var cmd = Command("SELECT Charge, Menge FROM " + chargenTable + " WHERE Mandant = @man AND BelPosID = @pos AND BelPosStID = 0 ORDER BY Charge", "man", Mandant.Id, "pos", pos.Handle))
                    using (var r = cmd.ExecuteReader())
                        while (r.Read())
                        {
                            pos.Lagerplatz = pos.Lagerplatz ?? new LagerPositionCollection();
                            if (pos.Lagerplatz.Count == 0) pos.Lagerplatz.Add(new LagerPosition { Menge = pos.Menge, MengeBasis = pos.MengeBasis });
                            pos.Lagerplatz[0].ChargenCollection.Add(new ChargenEintrag { Charge = Get<string>(r, "Charge"), Menge = Get<decimal>(r, "Menge") });
                        }
            return true;
        }

        /// <summary>The customer takes only complete deliveries (102).</summary>
        public bool AllowOnlyCompleteDelivery { get; set; }
        private static int _rangeUnique;
        private int _handleRangeUnique;
        /// <summary>A number of this document object (from <paramref name="range"/> on), unique in the session: a key for per-document values (102).</summary>
        public int HandleRangeUnique(int range) => _handleRangeUnique != 0 ? _handleRangeUnique : (_handleRangeUnique = range + System.Threading.Interlocked.Increment(ref _rangeUnique));
        /// <summary>Sets the document's delivery date (101).</summary>
        public void SetLiefertermin(DateTime liefertermin) => Liefertermin = liefertermin;
        public bool Validate(bool mitPositionen) => Validate();

        public bool Validate()
        {
            if (Belegart == null) Errors.AppendError(25020, "Keine Belegart.");
            if (string.IsNullOrEmpty(A0Konto)) Errors.AppendError(25020, "Kein Konto.");
            return Errors.NumberOfErrors == 0;
        }

        public void Calculate(bool mitPositionen, bool mitZuschlaegen) => Calculate(mitPositionen);

        public void Calculate(bool calcPos = true)
        {
            if (calcPos) foreach (var p in Positionen) p.Calculate();
            Bruttobetrag = Positionen.Sum(p => p.Gesamtpreis);
        }

        public void Renumber()
        {
            int n = 0;
            foreach (var p in Positionen) p.Positionsnummer = (++n).ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>Writes the document and its positions; a new document gets BelID and Belegnummer.
        /// With <paramref name="abbruchBeiWarnung"/> a warning stops the save.</summary>
        public bool Save(bool abbruchBeiWarnung = false)
        {
            if (Errors.NumberOfErrors > 0 || (abbruchBeiWarnung && Errors.NumberOfWarnings > 0)) return false;
            var dev = Mandant.MainDevice;
            dev.GenericConnection.BeginTransaction();
            try
            {
                if (Handle == 0)
                {
                    Handle = NewId(Table, "BelID");
                    // the next number of the document type's number range
                    using (var cmd = Command("SELECT MAX(Belegnummer) FROM " + Table + " WHERE Mandant = @man AND Belegkennzeichen = @kz", "man", Mandant.Id, "kz", Belegart?.Kennzeichen))
                    {
                        var last = cmd.ExecuteScalar();
                        Belegnummer = (last == null || last is DBNull ? 0 : Convert.ToInt32(last, CultureInfo.InvariantCulture)) + 1;
                    }
                }
                if (Belegjahr == 0) Belegjahr = (short)Belegdatum.Year;
                if (Periode == 0) Periode = Belegdatum.Year * 1000 + Belegdatum.Month;
                Upsert(Table, new object[] { "Mandant", Mandant.Id, "BelID", Handle },
                    "Belegkennzeichen", Belegart?.Kennzeichen, "Belegnummer", Belegnummer, "Belegdatum", Belegdatum, "Belegjahr", Belegjahr, "Periode", Periode,
                    "A0Empfaenger", A0Konto, "VorID", VorgangsHandle, "ReferenzBelID", HandleReferenzbeleg, "Bearbeiter", Bearbeiter,
                    "Liefertermin", Liefertermin == DateTime.MinValue ? (object)null : Liefertermin, "Bruttobetrag", Bruttobetrag, "FibuTan", FibuHandle, "WKz", Wkz, "SaveStatus", (short)2);
                // the taxation, where the table has it
                if (Renlarex.OfficeLine.Data.Entities.EntityItem.TableColumns(dev.GenericConnection, Table).Contains("Besteuerung"))
                    Upsert(Table, new object[] { "Mandant", Mandant.Id, "BelID", Handle }, "Besteuerung", Besteuerung);
                // the document's user-defined fields that have a value
                foreach (var f in UserProperties.Where(f => f.Value != null && Renlarex.OfficeLine.Data.Entities.EntityItem.TableColumns(dev.GenericConnection, Table).Contains(f.Name)))
                    Upsert(Table, new object[] { "Mandant", Mandant.Id, "BelID", Handle }, f.Name, f.Value);
                if (VorgangsHandle != 0)
                {
                    Command("DELETE FROM " + Table + "Vorgaenge WHERE Mandant = @man AND BelID = @id", "man", Mandant.Id, "id", Handle).ExecuteNonQuery();
                    Command("INSERT INTO " + Table + "Vorgaenge (Mandant, BelID, VorID) VALUES (@man, @id, @vor)", "man", Mandant.Id, "id", Handle, "vor", VorgangsHandle).ExecuteNonQuery();
                }
                foreach (var p in Positionen.DeleteCollection.Where(p => p.Handle != 0))
                    Command("DELETE FROM " + PositionTable + " WHERE Mandant = @man AND BelPosID = @pos", "man", Mandant.Id, "pos", p.Handle).ExecuteNonQuery();
                var columns = Renlarex.OfficeLine.Data.Entities.EntityItem.TableColumns(dev.GenericConnection, PositionTable);
                foreach (var p in Positionen)
                {
                    if (p.Handle == 0) p.Handle = NewId(PositionTable, "BelPosID");
                    p.BelegHandle = Handle;
                    var values = new List<object> { "BelID", Handle, "Position", p.Positionsnummer, "Positionstyp", (int)p.Positionstyp, "Artikelnummer", p.Artikelnummer,
                        "AuspraegungID", p.AuspraegungsHandle, "Bezeichnung1", p.Bezeichnung1, "Mengeneinheit", p.Mengeneinheit, "Menge", p.Menge, "MengeBasis", p.MengeBasis,
                        "Einzelpreis", p.Einzelpreis, "Gesamtpreis", p.Gesamtpreis, "VorPosID", p.VorgangspositionsHandle, "ReferenzBelPosID", p.HandleReferenz,
                        "Liefertermin", p.Liefertermin == DateTime.MinValue ? (object)null : p.Liefertermin, "IstErledigt", (short)(p.IstErledigt ? -1 : 0) };
                    // the user-defined fields of the position that the table has as columns
                    foreach (var f in p.UserProperties.Where(f => columns.Contains(f.Name))) { values.Add(f.Name); values.Add(f.Value); }
                    if (columns.Contains("Steuercode")) { values.Add("Steuercode"); values.Add(p.Steuercode); }
                    Upsert(PositionTable, new object[] { "Mandant", Mandant.Id, "BelPosID", p.Handle }, values.ToArray());
                }
                Positionen.DeleteCollection.Clear();
                dev.GenericConnection.CommitTransaction();
                Speichermode = BelegSpeicherstatus.Gespeichert;
                return true;
            }
            catch (Exception ex)
            {
                dev.GenericConnection.RollbackTransaction();
                Errors.AppendException(ex);
                return false;
            }
        }

        /// <summary>Makes this (new) document a document of type <paramref name="belegKennzeichen"/> from source document
        /// <paramref name="belegHandle"/>: type, date, account, currency, delivery date and process; the positions are
        /// taken over by AddBelegPositionen.</summary>
        public bool Transform(int belegHandle, string belegKennzeichen, DateTime applicationDate, short applicationYear, bool istVorverkaufsbeleg, bool mitVorgang)
        {
            var quelle = new Beleg(Mandant, Erfassungsart);
            if (!quelle.Load(belegHandle))
            {
                quelle.Errors.CopyTo(Errors);
                return false;
            }
            Belegart = new Belegarten(Mandant).Belegart(Mandant, Erfassungsart, belegKennzeichen);
            Belegdatum = applicationDate;
            Belegjahr = applicationYear;
            A0Konto = quelle.A0Konto;
            VKRechnungsempfaenger = quelle.VKRechnungsempfaenger;
            Wkz = quelle.Wkz;
            Liefertermin = quelle.Liefertermin;
            VorgangsHandle = quelle.VorgangsHandle;
            Hauptvorgang = new BelegVorgangItem { Mandant = Mandant.Id, VorID = quelle.VorgangsHandle };
            HandleReferenzbeleg = belegHandle;
            BelegHerkunft = Belegherkunft.Transformation;
            return true;
        }

        /// <summary>Appends the positions of document <paramref name="belegHandle"/> as new positions referring to them.</summary>
        public void AddBelegPositionen(int belegHandle, bool mitReferenz)
        {
            var quelle = new Beleg(Mandant, Erfassungsart);
            if (!quelle.Load(belegHandle)) return;
            foreach (var q in quelle.Positionen.Where(p => p.Positionstyp != Positionstyp.Textinformation))
            {
                var p = q.CloneTo(this);
                // the host keys a position taken over with its reference by "_" and the source's handle (108 finds it so)
                if (mitReferenz) { p.HandleReferenz = q.Handle; p.CollectionKey = "_" + q.Handle; }
                Positionen.Add(p);
            }
            Renumber();
        }

        public void AddBelegTextPositionen(int belegHandle, bool mitReferenz)
        {
            var quelle = new Beleg(Mandant, Erfassungsart);
            if (!quelle.Load(belegHandle)) return;
            foreach (var q in quelle.Positionen.Where(p => p.Positionstyp == Positionstyp.Textinformation)) Positionen.Add(q.CloneTo(this));
            Renumber();
        }

        /// <summary>Appends the positions of the document as reversal (negative quantity) positions.</summary>
        public void AddStornobelegPositionen(int belegHandle, bool mitReferenz)
        {
            var quelle = new Beleg(Mandant, Erfassungsart);
            if (!quelle.Load(belegHandle)) return;
            foreach (var q in quelle.Positionen)
            {
                var p = q.CloneTo(this);
                p.Menge = -p.Menge;
                p.MengeBasis = -p.MengeBasis;
                if (mitReferenz) p.HandleReferenz = q.Handle;
                Positionen.Add(p);
            }
            Renumber();
        }

        /// <summary>A new document of type <paramref name="belegKennzeichen"/> with date and fiscal year.</summary>
        public bool Initialize(string belegKennzeichen, DateTime belegdatum, short belegjahr)
        {
            Belegart = new Belegarten(Mandant).Belegart(Mandant, Erfassungsart, belegKennzeichen);
            Belegdatum = belegdatum;
            Belegjahr = belegjahr;
            Periode = belegdatum.Year * 1000 + belegdatum.Month;
            // a new document has the user-defined fields of its table (empty)
            foreach (var column in Renlarex.OfficeLine.Data.Entities.EntityItem.TableColumns(Mandant.MainDevice.GenericConnection, Table))
                if (column.StartsWith("USER_", StringComparison.OrdinalIgnoreCase) && UserProperties[column] == null)
                    UserProperties.Add(new Renlarex.OfficeLine.Engine.UserDefinedField(column, column, 0, false, null, true, null));
            return true;
        }

        /// <summary>Sets the account (ELBELORKontokorrent); false with an error when it does not exist.</summary>
        public bool SetKonto(string konto, bool mitRefresh)
        {
            var where = "Mandant = " + Mandant.Id + " AND Kto = '" + (konto ?? string.Empty).Replace("'", "''") + "'";
            if (Mandant.MainDevice.Lookup.RowCount("*", "ELBELORKontokorrent", where) == 0)
            {
                Errors.AppendError(25020, "Konto '" + konto + "' nicht gefunden.");
                return false;
            }
            A0Konto = konto;
            VKRechnungsempfaenger = konto;
            A0Matchcode = Mandant.MainDevice.Lookup.GetString("Matchcode", "ELBELORKontokorrent", where) ?? string.Empty;
            return true;
        }

        /// <summary>Obligatory surcharges, graduated discounts and standard texts of the account: the stand-in keeps none.</summary>
        public void ReadObligatorischeZuschlaege() { }
        public void ReadObligatorischeStaffelrabatte() { }
        public void ReadStandardTexte(bool mitPositionen) { }

        public void TransformFromAnzahlungsrechnung() { }
        public void ErmittleProjektAndStornoFlags() { }
        public void ReadVorgaengeMitProjektData(bool mitProjekt) { }
        public void PrepareForDataService() { }
        public void SetVariantendruck() { }
        public void RefreshSepaMandat(bool a, bool b) { }
        public void RefreshSepaMandat() { }
        public bool SetKonto(string konto) => SetKonto(konto, true);
        /// <summary>The statistics are computed again on the next save (074).</summary>
        public bool IstDirtyStatistik { get; set; }
        public void SetKommissionierungsfreigabe(bool freigabe) => VKHatKommissionierungsfreigabe = freigabe;

        /// <summary>Appends position <paramref name="belPosId"/> of document <paramref name="belId"/> as a new position
        /// referring to it; false with an error when the position does not exist.</summary>
        public bool AddBelegPosition(int belId, int belPosId)
        {
            var quelle = new Beleg(Mandant, Erfassungsart);
            var q = quelle.Load(belId) ? quelle.Positionen.FirstOrDefault(p => p.Handle == belPosId) : null;
            if (q == null)
            {
                Errors.AppendError(25020, "Position " + belPosId + " des Belegs " + belId + " nicht gefunden.");
                return false;
            }
            var pos = q.CloneTo(this);
            pos.HandleReferenz = q.Handle;
            Positionen.Add(pos);
            Renumber();
            return true;
        }
        public void RefreshTexte(int textArt, int ansprechpartnerHandle) { }
        public void SetLagerplatzzuordnung(bool istVorverkaufsbeleg) { }
        public void SetProjekt(string projektnummer) => VKProjektnummer = projektnummer;
        public void SetProjektEigenschaften(string projektnummer) => VKProjektnummer = projektnummer;
        public void VKChangeBelegartProjekt(Belegart belegart) => Belegart = belegart;
        public void SetAbweichendesRechnungsKonto(string konto, bool refresh) => VKRechnungsempfaenger = konto;

        /// <summary>Number of positions whose tax code changed; the stand-in keeps the tax codes.</summary>
        public int RefreshMehrwertsteuer(bool mitPositionen = true) => 0;

        public bool GetRCPosUeberUnterschreitung(bool pruefen, ref string warnung, ref string fehler) => false;

        public void SetVorgangsHandle(int vorgangsHandle)
        {
            VorgangsHandle = vorgangsHandle;
            if (Hauptvorgang == null) Hauptvorgang = new BelegVorgangItem { Mandant = Mandant.Id, BelID = Handle };
            Hauptvorgang.VorID = vorgangsHandle;
        }

        public bool SetVorgangsHandleWithCheck(int vorgangsHandle, bool pruefen)
        {
            SetVorgangsHandle(vorgangsHandle);
            return true;
        }

        /// <summary>Hands the document to accounting (the FiBu handle is the document id).</summary>
        public bool PelriroUebergabe(DateTime datum)
        {
            FibuHandle = Handle;
            return Command("UPDATE " + Table + " SET FibuTan = @fibu WHERE Mandant = @man AND BelID = @id", "fibu", FibuHandle, "man", Mandant.Id, "id", Handle).ExecuteNonQuery() > 0;
        }
        public string A0Anrede { get; set; } = string.Empty;
        public string A0Land { get; set; } = string.Empty;
        public string A0Matchcode { get; set; } = string.Empty;
        public string A0Name1 { get; set; } = string.Empty;
        public string A0Name2 { get; set; } = string.Empty;
        public string A0Ort { get; set; } = string.Empty;
        public string A0Postleitzahl { get; set; } = string.Empty;
        public string A0Strasse { get; set; } = string.Empty;
        public string A0Zusatz { get; set; } = string.Empty;
        public string A1Anrede { get; set; } = string.Empty;
        public short A1Besteuerung { get; set; }
        public string A1Land { get; set; } = string.Empty;
        public string A1Name1 { get; set; } = string.Empty;
        public string A1Name2 { get; set; } = string.Empty;
        public string A1Ort { get; set; } = string.Empty;
        public string A1Postleitzahl { get; set; } = string.Empty;
        public string A1Strasse { get; set; } = string.Empty;
        public string A1Zusatz { get; set; } = string.Empty;
        public string A2Anrede { get; set; } = string.Empty;
        public string A2Land { get; set; } = string.Empty;
        public string A2Name1 { get; set; } = string.Empty;
        public string A2Name2 { get; set; } = string.Empty;
        public string A2Ort { get; set; } = string.Empty;
        public string A2Postleitzahl { get; set; } = string.Empty;
        public string A2Strasse { get; set; } = string.Empty;
        public string A2Zusatz { get; set; } = string.Empty;
        public string A3Anrede { get; set; } = string.Empty;
        public string A3Land { get; set; } = string.Empty;
        public string A3Name1 { get; set; } = string.Empty;
        public string A3Name2 { get; set; } = string.Empty;
        public string A3Ort { get; set; } = string.Empty;
        public string A3Postleitzahl { get; set; } = string.Empty;
        public string A3Strasse { get; set; } = string.Empty;
        public string A3Zusatz { get; set; } = string.Empty;
        public string A4Anrede { get; set; } = string.Empty;
        public string A4Land { get; set; } = string.Empty;
        public string A4Name1 { get; set; } = string.Empty;
        public string A4Name2 { get; set; } = string.Empty;
        public string A4Ort { get; set; } = string.Empty;
        public string A4Postleitzahl { get; set; } = string.Empty;
        public string A4Strasse { get; set; } = string.Empty;
        public string A4Zusatz { get; set; } = string.Empty;
        public string Auswertungskennzeichen { get; set; } = string.Empty;
        public bool AutoReverseCharge { get; set; }
        public short Besteuerung { get; set; }
        public short BesteuerungReverseCharge { get; set; }
        public short EKBudgetperiode { get; set; }
        public string EKLieferschein { get; set; } = string.Empty;
        public string EULand { get; set; } = string.Empty;
        public string EUUmsatzsteuerId { get; set; } = string.Empty;
        public string Formularvariante { get; set; } = string.Empty;
        public string Fusstext { get; set; } = string.Empty;
        public string FusstextHtml { get; set; } = string.Empty;
        public string Geschaeftsart { get; set; } = string.Empty;
        public bool HatBruttopreise { get; set; }
        public bool HatVorgangsUpdate { get; set; }
        public int Journal { get; set; }
        public string Kontocode { get; set; } = string.Empty;
        public string Kopftext { get; set; } = string.Empty;
        public string KopftextHtml { get; set; } = string.Empty;
        public string Kostenstelle { get; set; } = string.Empty;
        public string Kostentraeger { get; set; } = string.Empty;
        public string Lieferbedingung { get; set; } = string.Empty;
        public string Matchcode { get; set; } = string.Empty;
        public string Memo { get; set; } = string.Empty;
        public string Rabatttext1 { get; set; } = string.Empty;
        public decimal Rabattbasis1 { get; set; }
        public decimal Rabattbasis2 { get; set; }
        public decimal Rabattbasis3 { get; set; }
        /// <summary>The document's currency (Wkz).</summary>
        public Waehrung Waehrung => Mandant.WaehrungsManager.GetWaehrung(Wkz);
        /// <summary>Gross amount in the company's own currency.</summary>
        public decimal BruttobetragEW => Fremdwaehrungskurs == 0m ? Bruttobetrag : Math.Round(Bruttobetrag / Fremdwaehrungskurs, 2);
        /// <summary>Amount after the document discounts.</summary>
        public decimal Nettobetrag => Bruttobetrag - Rabattbetrag1 - Rabattbetrag2 - Rabattbetrag3;
        public string Rabatttext2 { get; set; } = string.Empty;
        public string Rabatttext3 { get; set; } = string.Empty;
        public string Referenznummer { get; set; } = string.Empty;
        public string Referenzzeichen { get; set; } = string.Empty;
        public BelegSteuerCollection Steuern { get; set; } = new BelegSteuerCollection();
        public Renlarex.OfficeLine.Engine.UserDefinedFieldCollection UserProperties { get; set; } = new Renlarex.OfficeLine.Engine.UserDefinedFieldCollection();
        /// <summary>UserProperty(name) (VB): the value of a user field of the document.</summary>
        public UserPropertyAccessor UserProperty => new UserPropertyAccessor(UserProperties);
        /// <summary>The setter of the indexed UserProperty in the form the host's callers write it (095).</summary>
        public void set_UserProperty(string name, object value) => UserProperty[name] = value;
        // read by the EDIFACT tools (013)
        public int A1AdressNummer { get; set; }
        public int AenderungsNummer { get; set; }
        public DateTime Aenderungsdatum { get; set; }
        public int EKRechnungsAdressNummer { get; set; }
        public string EKRechnungsersteller { get; set; } = string.Empty;
        public string KopftextRtf { get; set; } = string.Empty;
        public bool KopftextIstRichtext { get; set; }
        public bool FusstextIstRichtext { get; set; }
        public string FusstextRtf { get; set; } = string.Empty;
        public short InventurJahr { get; set; }
        public decimal Zwischensumme => Positionen.Sum(p => p.Gesamtpreis);
        public decimal Steuerbetrag => Bruttobetrag - Nettobetrag;
        public string VKAbladestelle { get; set; } = string.Empty;
        public decimal VKGewicht { get; set; }
        public decimal VKGewichtDifferenzbeleg { get; set; }
        public bool VKIstProvisionUmsatzbezogen { get; set; }
        public bool VKIstProvisionsfaehig { get; set; }
        public decimal VKProvision { get; set; }
        public string VKProvisionsgruppe { get; set; } = string.Empty;
        public decimal VKProvisionssatz { get; set; }
        public string VKTour { get; set; } = string.Empty;
        public string VKVertreter { get; set; } = string.Empty;
        public string VKWerkschluessel { get; set; } = string.Empty;
        public string Verkehrszweig { get; set; } = string.Empty;
        public string Versand { get; set; } = string.Empty;
        public bool XmlExport { get; set; }
        public bool XmlIstExportiert { get; set; }

        /// <summary>Tax codes of the positions for taxation and EU country; the stand-in keeps the tax codes, as RefreshMehrwertsteuer (015).</summary>
        public void RefreshSteuercode(short besteuerung, string euLand) { }
    }
}
