using belnetor.Extensions.Data;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// One reference line of a captured document position, with batches, serial numbers, pallets
    /// and packages kept in lists that are not columns; their keys are copied down by UpdateKeys.
    /// </summary>
    [SqlTableInstruction("abaMdeBelegePositionenReferenz")]
    public class MdeBelegPositionReferenz
    {
        #region Table Members
        [SqlIgnoreProperty]
        [JsonIgnore]
        public MdeBelegPosition Parent { get; set; }

        /// <summary>
        /// Referenziert ein BELNETOR-Objekt vom Typ .
        /// Wird von MDE-Services nicht ausgewertet und frei für Client-Anwendungen zur Verfügung gestellt.
        /// Dieser Wert wird nicht serialisiert!
        /// </summary>
        [SqlIgnoreProperty]
        public object ReferenceObject { get; set; } = null;

        #region Column Properties
        [Key]
        public short Mandant { get; set; }

        /// <summary>
        /// Kennung des Mobilen Datenerfassungsgerätes
        /// </summary>
        [Key]
        public string MachineID { get; set; }

        /// <summary>
        /// Aufsteigende SessionID, je MachineID (Tablet/Scanner)
        /// </summary>
        [Key]
        public int SessionID { get; set; }

        /// <summary>
        /// MDE-Beleg-Id (BelId)
        /// </summary>
        [Key]
        public long MdeBelID { get; set; }

        /// <summary>
        /// MDE-Belegposition-Position (BelPosId)
        /// </summary>
        [Key]
        public int MdeBelPosID { get; set; }

        /// <summary>
        /// Ziel/Ausgangs-Belegposition (BelPosId)
        /// </summary>
        [Key]
        public int ReferenzBelPosID { get; set; }

        /// <summary>
        /// Menge
        /// </summary>
        public decimal? Menge { get; set; }

        /// <summary>
        /// Menge in Basis-Einheit
        /// </summary>
        public decimal? MengeBasis { get; set; }

        /// <summary>
        /// Für Serverseitigen Abgleich mit der belnetor. Erst nach der Verarbeitung enhält das Feld gültige Informationen.
        /// Die Finale Verabrbeitung erfolgt Serverseitigund der Mengen-Calculator selbst ist mandantenabhängig. Theoretisch kann der Serverseitig Sollabgleich
        /// andere Ergebnisse liefern als der MengenCalculator-Wert je Belegposition.
        /// </summary>
        public decimal? MengeVerarbeitet { get; set; }

        /// <summary>
        /// Optionale Referenz auf die Vorgänger-Belegposition-Id (elektr. Ankündigungsnummer)
        /// </summary>
        public int? VorPosID { get; set; }

        /// <summary>
        /// Optionaler Liefertermin des Positionssolles.
        /// </summary>
        public DateTime? Liefertermin { get; set; }

        /// <summary>
        /// Kostenstelle (HeRoKostenstelle)
        /// </summary>
        public string Kostenstelle { get; set; }

        /// <summary>
        /// Kostenträger (HeRoKostentraeger)
        /// </summary>
        public string Kostentraeger { get; set; }

        /// <summary>
        /// Frei verwendbare Mitteilung, z.B. Prüfinformation, technischer Hinweis oder ähnliches (Felder: MDEBELPOS.FEHLER, _BBA0BL, _BBAMDE_FEHLMELD)
        /// </summary>
        public string MdeFehler { get; set; }

        /// <summary>
        /// Belegpositions-Id der Komponente im Kundenhandkarren.
        /// MDEBELPOS: _BBA0S1, BPOSSTID
        /// </summary>
        public int? BelPosIdELBELOR { get; set; }

        /// <summary>
        /// Referenziert die Quell-Belegposition
        /// Für Auftragsrückmeldungen wird hiermit die FA-Header-Beleg-Position Id adressiert, die RM soll verbucht werden gegen.
        /// MDEBEL: _BBA0E4
        /// </summary>
        public int? ReferenzBelID { get; set; }

        /// <summary>
        /// Kundennummer (EMPF) des Gegenparts, z.B. für Lieferanten-Wareneingäge oder Kunden-Warenausgänge (Kommissionierung).
        /// MDEBEL: _BBA0EA
        /// </summary>
        public string ReferenzA0Empfaenger { get; set; }

        /// <summary>
        /// Adressnummer des Gegenparts, z.B. für Lieferanten-Wareneingäge oder Kunden-Warenausgänge (Kommissionierung).
        /// MDEBEL: _BBA0EJ
        /// </summary>
        public int? ReferenzA1AdressNr { get; set; }

        /// <summary>
        /// Belegnummer des Gegenpart-Belegs.
        /// </summary>
        public string Referenznummer { get; set; }

        /// <summary>
        /// Externer Belegtyp des Gegenparts.
        /// </summary>
        public string ReferenzTyp { get; set; }

        /// <summary>
        /// -1 = Bereits durch eine Rückmeldung bestätigt/verbucht
        /// </summary>
        public short IstVerarbeitet { get; set; }

        /// <summary>
        /// Verarbeitet? (IstVerarbeitet)
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstVerarbeitetBool
        {
            // Only -1 counts as processed; any other stored value, including 1, reads as false.
            get => IstVerarbeitet == -1;
            // Writing false stores 0, so a previously stored value other than -1 or 0 is lost on
            // the first write.
            set { if (value) IstVerarbeitet = -1; else IstVerarbeitet = 0; }
        }

        /// <summary>
        /// Aufsteigende Subposition im HEADER, siehe auch: Wert -1 bei RM Sumpenposition!
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }
        #endregion

        /// <summary>
        /// These child lists are not columns and are saved separately; call UpdateKeys before
        /// saving so each child carries this line's key values.
        /// </summary>
        [SqlIgnoreProperty]
        public List<MdeBelegPositionReferenzCh> Chargen { get; set; } = new List<MdeBelegPositionReferenzCh>();

        [SqlIgnoreProperty]
        public List<MdeBelegPositionReferenzSn> Serien { get; set; } = new List<MdeBelegPositionReferenzSn>();

        [SqlIgnoreProperty]
        public List<MdeBelegPositionReferenzPal> Paletten { get; set; } = new List<MdeBelegPositionReferenzPal>();

        [SqlIgnoreProperty]
        public List<MdeBelegPositionReferenzColli> Collies { get; set; } = new List<MdeBelegPositionReferenzColli>();

        /// <summary>
        /// Für Client-Programme: Wird vom MDE-nEXT nicht verwendet.
        /// </summary>
        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();

        /// <summary>
        /// Die zu verarbeitende Restmenge der Belegposition ermitteln (Menge - MengeVerarbeitet)
        /// </summary>
        [SqlIgnoreProperty]
        public decimal RestMenge => Menge.GetValueOrDefault() - MengeVerarbeitet.GetValueOrDefault();
        #endregion

        /// <summary>
        /// Übernimmt die Sollbeleg-Referenzinformationen aus einer anderen Instanz
        /// </summary>
        /// <param name="sollRef"></param>
        public void SetSollReferenz(MdeBelegPositionReferenz sollRef)
        {
            // Only the target document reference is copied; quantities, keys, MdeFehler, the
            // partner fields ReferenzA0Empfaenger and ReferenzA1AdressNr and the child lists stay
            // as they were. sollRef must not be null.
            ReferenzBelID = sollRef.ReferenzBelID;
            ReferenzBelPosID = sollRef.ReferenzBelPosID;
            ReferenzBelPosStID = sollRef.ReferenzBelPosStID;
            Referenznummer = sollRef.Referenznummer;
            ReferenzTyp = sollRef.ReferenzTyp;
            VorPosID = sollRef.VorPosID;
            Liefertermin = sollRef.Liefertermin;
            Kostenstelle = sollRef.Kostenstelle;
            Kostentraeger = sollRef.Kostentraeger;
            BelPosIdELBELOR = sollRef.BelPosIdELBELOR;
        }

        public MdeBelegPositionReferenz Clone()
        {
            // MemberwiseClone would share the child lists, so each list is replaced and filled
            // with copies of its items; without this, editing the clone's batches would change the
            // original.
            var rm = (MdeBelegPositionReferenz)MemberwiseClone();

            rm.Chargen = new List<MdeBelegPositionReferenzCh>();
            rm.Serien = new List<MdeBelegPositionReferenzSn>();
            rm.Paletten = new List<MdeBelegPositionReferenzPal>();
            rm.Collies = new List<MdeBelegPositionReferenzColli>();

            // Batch copies are shallow, so their Analysen list is still shared with the original
            // batches.
            foreach (var ch in Chargen) rm.Chargen.Add(ch.Clone());
            foreach (var sn in Serien) rm.Serien.Add(sn.Clone());
            foreach (var pal in Paletten) rm.Paletten.Add(pal.Clone());
            foreach (var co in Collies) rm.Collies.Add(co.Clone());

            return rm;
        }

        /// <summary>
        /// Schlüsselfelder des Containers, Chargen, Serien prüfen und synchronisieren.
        /// </summary>
        public void UpdateKeys()
        {
            // Child numbers are recounted from 1 in list order on every call, so removing or
            // reordering an item renumbers all items after it.
            int refBelPosId = 0;
            foreach (var c in Chargen)
            {
                refBelPosId++;
                c.Mandant = Mandant;
                c.MdeBelID = MdeBelID;
                c.MachineID = MachineID;
                c.SessionID = SessionID;
                c.MdeBelPosID = MdeBelPosID;
                c.ReferenzBelPosID = ReferenzBelPosID;
                c.ReferenzBelPosStID = ReferenzBelPosStID;
                c.MdeBelPosChID = refBelPosId;

                int refChAnalId = 0;
                // Analysen already turns null into an empty list inside its getter; this
                // assignment only takes effect through the setter and keeps the loop from running
                // on null.
                if (c.Analysen == null) c.Analysen = new List<MdeBelegPositionReferenzChAnalyse>();
                foreach (var a in c.Analysen)
                {
                    refChAnalId++;
                    a.Mandant = Mandant;
                    a.MdeBelID = MdeBelID;
                    a.MachineID = MachineID;
                    a.SessionID = SessionID;
                    a.MdeBelPosID = MdeBelPosID;
                    a.ReferenzBelPosID = ReferenzBelPosID;
                    a.ReferenzBelPosStID = ReferenzBelPosStID;
                    a.MdeBelPosChID = c.MdeBelPosChID;
                    // AnalyseID restarts at 1 for each batch, so an analysis is only unique
                    // together with its batch number MdeBelPosChID.
                    a.AnalyseID = refChAnalId;
                }
            }
            refBelPosId = 0;
            foreach (var s in Serien)
            {
                refBelPosId++;
                s.Mandant = Mandant;
                s.MdeBelID = MdeBelID;
                s.MachineID = MachineID;
                s.SessionID = SessionID;
                s.MdeBelPosID = MdeBelPosID;
                s.ReferenzBelPosID = ReferenzBelPosID;
                s.ReferenzBelPosStID = ReferenzBelPosStID;
                s.MdeBelPosSnID = refBelPosId;
            }

            int palId = 0;
            foreach (var p in Paletten)
            {
                palId++;
                p.Mandant = Mandant;
                p.MdeBelID = MdeBelID;
                p.MachineID = MachineID;
                p.SessionID = SessionID;
                p.MdeBelPosID = MdeBelPosID;
                p.ReferenzBelPosID = ReferenzBelPosID;
                p.ReferenzBelPosStID = ReferenzBelPosStID;
                p.MdeBelPosPalID = palId;

                foreach (var coll in p.Collies)
                {
                    coll.Mandant = Mandant;
                    coll.MdeBelID = MdeBelID;
                    coll.MachineID = MachineID;
                    coll.SessionID = SessionID;
                    coll.MdeBelPosID = MdeBelPosID;
                    coll.ReferenzBelPosID = ReferenzBelPosID;
                    coll.ReferenzBelPosStID = ReferenzBelPosStID;
                    coll.MdeBelPosPalID = p.MdeBelPosPalID;
                    // A package number already above 0 is kept and only 0 or negative numbers are
                    // filled with the next number above the highest one on this pallet, so numbers
                    // do not repeat.
                    if (!(coll.MdeBelPosPalColliID > 0))
                        coll.MdeBelPosPalColliID = p.Collies.Max(x => x.MdeBelPosPalColliID > 0 ? x.MdeBelPosPalColliID : 0) + 1;
                }
            }

            int refColliId = 0;
            foreach (var c in Collies)
            {
                refColliId++;
                c.Mandant = Mandant;
                c.MdeBelID = MdeBelID;
                c.MachineID = MachineID;
                c.SessionID = SessionID;
                c.MdeBelPosID = MdeBelPosID;
                c.ReferenzBelPosID = ReferenzBelPosID;
                c.ReferenzBelPosStID = ReferenzBelPosStID;
                // Free packages are numbered in ReferenzColliID, separate from the package numbers
                // inside pallets.
                c.ReferenzColliID = refColliId;
            }
        }

        /// <summary>
        /// Setzt die Menge und die Handlingunits auf 0 zurück.
        /// </summary>
        public void ResetMenge()
        {
            // Quantities, batches, serials, pallets and packages are cleared; MengeVerarbeitet
            // keeps its value.
            Menge = 0;
            MengeBasis = 0;
            Chargen = new List<MdeBelegPositionReferenzCh>();
            Serien = new List<MdeBelegPositionReferenzSn>();
            Paletten = new List<MdeBelegPositionReferenzPal>();
            Collies = new List<MdeBelegPositionReferenzColli>();
        }

        /// <summary>
        /// Setzt die Menge
        /// Im Falle eines Hauptkomponenten-Hauptbelegs wird die Menge auf die zugehörige Palette gesetzt.
        /// </summary>
        /// <param name="menge"></param>
        public void SetMenge(MengePosition menge)
        {
            // Parent must be set, otherwise this throws; Menge is recomputed from the base
            // quantity by the parent's calculator with the parent's MengeArt (0 when not set).
            MengeBasis = menge.MengeBasis;
            Menge = Parent.MengenCalculator.GetMenge(menge.MengeBasis, Parent.MengeArt.GetValueOrDefault(), false);


            // Existing batch quantities are first set to 0 so that batches missing from the new
            // quantity are removed further down, while batches that remain keep their other
            // fields.
            Chargen.ForEach((a) => { a.Menge = 0; });

            foreach (var ch in menge.Chargen.Values)
            {
                // Batches are matched without regard to case; a batch with a null Charge on either
                // side throws here.
                var c = Chargen.Find((a) => a.Charge.ToLower() == ch.Charge.ToLower());
                if (c == null)
                    Chargen.Add(new MdeBelegPositionReferenzCh() { Charge = ch.Charge, Menge = ch.Menge });
                else
                    c.Menge += ch.Menge;
            }

            // Batches with quantity 0 or null are dropped, including a batch that was passed in
            // with quantity 0.
            var ch0 = Chargen.Where((a) => a.Menge.GetValueOrDefault() == 0).ToList();
            foreach (var ch in ch0)
                Chargen.Remove(ch);

            // Serial numbers are rebuilt from scratch, so any other fields on the old serial
            // entries are lost.
            Serien.Clear();
            foreach (var sn in menge.SerienNrn.Values)
                Serien.Add(new MdeBelegPositionReferenzSn() { Seriennummer = sn.SerienNr });

            //Versorgt die Haupt-Palette mit der Menge dieses Belegs.
            //Wenn es sich um eine Eigenproduktionsmeldung handelt, in der die erste Palette die Hauptkomponente ist, dann soll die Menge der FA-Rückmeldung in eben dieser Haupt-Palette stehen.
            
            if (Paletten.Any())
            {
                // Only the first pallet receives the position quantity; other pallets keep their
                // own quantities.
                Paletten[0].Menge = Menge;
                Paletten[0].MengeBasis = MengeBasis;
            }
        }

        /// <summary>
        /// Ermittelt die Menge in Basiseinheit der Belegposition
        /// </summary>
        /// <returns></returns>
        public MengePosition ToMengePosition()
        {
            var menge = new MengePosition() { MengeBasis = MengeBasis.GetValueOrDefault() };

            foreach (var ch in Chargen)
                menge.Chargen.Add(ch.Charge.ToLower(), new ChargePosition() { Charge = ch.Charge, Menge = ch.Menge.GetValueOrDefault() });

            foreach (var sn in Serien.Select((a) => a.Seriennummer))
                menge.SerienNrn.Add(sn.ToLower(), new SerienNrPosition() { SerienNr = sn });

            // When no base quantity is stored, the larger of the batch total and the serial count
            // is used: batches 3 + 2 with 4 serials give 5, and no batches with 4 serials give 4.
            if (menge.MengeBasis <= 0)
            {
                decimal n = menge.Chargen.Values.Sum((a) => a.Menge);
                int s = menge.SerienNrn.Count;
                menge.MengeBasis = n >= s ? n : s;
            }

            return menge;
        }
    }
}
