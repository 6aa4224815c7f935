/*
 * Models one captured position of a mobile data-entry document, together with its sub-positions,
 * references, properties, load carriers and images. Its key fields (Mandant, SessionID, MachineID,
 * MdeBelID, MdeBelPosID, AenderungsNr) are copied into every child by UpdateKeys, which must run
 * whenever those keys change. Bilder is not stored on the position but filtered on each read from
 * the owning MdeBeleg through Parent. SetArtikel fills the article fields, and MengenCalculator
 * builds a quantity calculator from them and from the stored unit. Clone makes a deep copy of the
 * lists so a copy can be changed without touching the source.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde
{
    public class MdeBelegPosition : UserDefinedFieldEntityBase
    {
        public MdeBelegPosition() : base()
        {
        }

        /// <summary>
        /// Name under which the user-defined fields of this entity are looked up.
        /// </summary>
        public override string UserDefinedFieldsClassName
        {
            get
            {
                return "MDE-Belegposition";
            }
        }

        #region Properties

        public int AenderungsNr { get; set; }

        public short Mandant { get; set; }

        public string MachineID { get; set; }

        public int SessionID { get; set; }

        public long MdeBelID { get; set; }

        public int MdeBelPosID { get; set; }

        public int? PosIndex { set; get; }

        public string Artikelnummer { get; set; }

        public string EANNummer { get; set; }

        public int AuspraegungID { get; set; }

        public string Bezeichnung1 { get; set; }

        public string Bezeichnung2 { get; set; }

        public DateTime? Liefertermin { get; set; }

        public decimal? Menge { get; set; }

        public string Mengeneinheit { get; set; }

        public ArtikelMengenart? MengeArt { get; set; }

        public int LagerPlatzID { get; set; }

        public decimal? Einzelpreis { get; set; }

        public decimal? Rabatt { get; set; }

        public decimal? Rabattbetrag { get; set; }

        public short? Nachweispflicht { get; set; }

        public short? Chargenpflicht { get; set; }

        [Obsolete("This property is obsolete. Never used in MDE.")]
        public short? Status { get; set; }

        public string MdeFehler { get; set; }

        public string Memo { get; set; }

        public decimal? Gesamtpreis { get; set; }

        public int? HerkunftsLPKennung { get; set; }

        public string MdeWarnungen { get; set; }

        public decimal? MengeBasis { get; set; }

        public decimal? MengeVerarbeitet { get; set; }

        public string BearbeitetVon { get; set; }

        public int? SollbelegBelPosId { get; set; }

        public MdePositionsType PosType { get; set; }

        [Obsolete("This property is obsolete. Use table 'abaMdeBelegePositionenLadungstraeger' instead.")]
        public string Ladungstraeger { get; set; }

        [Obsolete("This property is obsolete. Never used in MDE.")]
        public int? FarbeID { get; set; }

        public string FarbeIDHex { get; set; }

        [Obsolete("This property is obsolete. Never used in MDE.")]
        public bool IstEinzelpreisManuell { get; set; }

        public MdeStuecklistenTypen? StuecklistenTyp { get; set; }

        /// <summary>
        /// Id of the parent position when this row is a sub-position; the loader treats null or 0
        /// as top-level and groups rows whose value equals another row's MdeBelPosID under that
        /// row.
        /// </summary>
        public int? MdeBelPosStID { get; set; }

        public decimal? MengeFaktor { get; set; }

        [Obsolete("This property is obsolete. Never used in MDE.")]
        public bool IstErsatzartikel { get; set; }

        [Obsolete("This property is obsolete. Never used in MDE.")]
        public int? PalettenEtikettAnzahl { get; set; }

        [Obsolete("This property is obsolete. Never used in MDE.")]
        public bool MitUebernameInArtikelstamm { get; set; }

        [Obsolete("This property is obsolete. Never used in MDE.")]
        public decimal? SollmengeHandelseinheitJePalette { get; set; }

        public DateTime? MdeErfassungBeginn { get; set; }

        public DateTime? MdeErfassungEnde { get; set; }

        public decimal? MdeErfassungDauer { get; set; }

        public DateTime? MdeErfassungPauseBeginn { get; set; }

        public DateTime? MdeErfassungPauseEnde { get; set; }

        public decimal? MdeErfassungPauseDauer { get; set; }

        [SqlIgnoreProperty]
        public Guid RowGuid { get; set; }

        public decimal? MengeBasisMin { get; set; }

        public decimal? MengeBasisMax { get; set; }

        [Obsolete("This property is obsolete. Never used in MDE.")]
        public string ZielSeriennummer { get; set; }

        public decimal MengeUmrechnung { get; set; }

        public short MengeNKS { get; set; }

        public string MengeBasiseinheit { get; set; }

        public short MengeBasisNKS { get; set; }

        /// <summary>
        /// Members marked with this attribute are left out of the generated SQL, so these lists are
        /// filled and saved separately from the position row.
        /// </summary>
        [SqlIgnorePropertyAttribute]
        public List<MdeBelegPosition> SubPositionen { get; set; } = new List<MdeBelegPosition>();

        [SqlIgnorePropertyAttribute]
        public List<MdeBelegPositionReferenz> Referenzen { get; set; } = new List<MdeBelegPositionReferenz>();

        [SqlIgnorePropertyAttribute]
        public List<MdeBelegBild> Bilder { get {
                // Without a parent document there is no image list to filter, so an empty list is
                // returned.
                if(Parent != null)
                {
                    // A new list is built on every read, so adding to or removing from the result
                    // does not change Parent.Bilder.
                    return Parent.Bilder.Where(b => b.MachineID == MachineID && b.SessionID == SessionID && b.MdeBelID == MdeBelID && b.MdeBelPosID == MdeBelPosID).ToList();
                }
                return new List<MdeBelegBild>();
            } 
        }

        public string InBearbeitung { get; set; }

        public short SperrStatus { get; set; }

        [SqlIgnorePropertyAttribute]
        public List<MdeBelegPositionEigenschaft> Eigenschaften { get; set; } = new List<MdeBelegPositionEigenschaft>();

        [SqlIgnorePropertyAttribute]
        public List<MdeBelegPositionLadungstraeger> Ladungstraegers { get; set; } = new List<MdeBelegPositionLadungstraeger>();

        [SqlIgnorePropertyAttribute]
        public ErrorCollection Errors { get; set; } = new ErrorCollection();

        public string ScanValue { get; set; }

        #endregion

        #region SharedItems

        [SqlIgnorePropertyAttribute]
        public ArtikelItem ArtikelItem { set; get; }

        [SqlIgnorePropertyAttribute]
        public ArtikelVariantItem ArtikelVariantenItem { get; set; }

        [SqlIgnorePropertyAttribute]
        public MdeBeleg Parent { get; set; }

        /// <summary>
        /// Only Clone replaces this dictionary; it holds runtime values and is not written to the
        /// database.
        /// </summary>
        [SqlIgnorePropertyAttribute]
        public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();

        public void SetParameter<T>(string name, T prm)
        {
            // Sets or overwrites, so repeated calls with the same name keep only the last value.
            if (Parameters.ContainsKey(name))
                Parameters[name] = prm;
            else
                Parameters.Add(name, prm);
        }

        public T GetParameter<T>(string name)
        {
            // A missing name and a stored null both give default(T). Otherwise the stored object
            // is cast directly, so a different type throws InvalidCastException, for example an
            // int stored and read back as long.
            if (Parameters.ContainsKey(name) && Parameters[name] == null)
                return default(T);
            else if (Parameters.ContainsKey(name))
                return (T)Parameters[name];
            else
                return default(T);
        }
        #endregion

        public MdeBelegPosition Clone(MdeBeleg parent = null)
        {
            // MemberwiseClone copies only references, so every list below is rebuilt; otherwise
            // the copy and the source would share and change the same lists. ArtikelItem and
            // ArtikelVariantenItem stay shared.
            var clone = (MdeBelegPosition)MemberwiseClone();
            clone.Parent = parent;
            clone.UserDefinedFields = UserDefinedFields.Clone();

            clone.SubPositionen = new List<MdeBelegPosition>();
            foreach(var sp in SubPositionen)
            {
                // Sub-positions get the same document parent as the copy, not the copied position.
                clone.SubPositionen.Add(sp.Clone(parent));
            }

            clone.Referenzen = new List<MdeBelegPositionReferenz>();
            foreach (var r in Referenzen)
            {
                // Each reference clone receives the new position as argument, tying it to the copy
                // rather than the source.
                clone.Referenzen.Add(r.Clone(clone));
            }

            clone.Eigenschaften = new List<MdeBelegPositionEigenschaft>();
            foreach (var e in Eigenschaften)
            {
                clone.Eigenschaften.Add(e.Clone());
            }

            clone.Ladungstraegers = new List<MdeBelegPositionLadungstraeger>();
            foreach (var e in Ladungstraegers)
            {
                clone.Ladungstraegers.Add(e.Clone());
            }

            // The copy starts with no parameters.
            clone.Parameters = new Dictionary<string, object>();
            return clone;
        }

        /// <summary>
        /// Adds a new <see cref="MdeBelegPositionReferenz"/> to the <see cref="MdeBelegPosition"/> and sets the parent-link.
        /// </summary>
        /// <returns>The added <see cref="MdeBelegPositionReferenz"/>.</returns>
        public MdeBelegPositionReferenz AddReferenz()
        {
            var res = new MdeBelegPositionReferenz() { Parent = this };
            Referenzen.Add(res);
            return res;
        }

        /// <summary>
        /// Turns the collected errors and warnings into the text columns that UpdateError later
        /// saves, then does the same for each reference; run it before saving, or the stored texts
        /// show the old state.
        /// </summary>
        internal void SynchErrors()
        {
            this.MdeFehler = Errors.GetErrorsDescriptionSummary();
            this.MdeWarnungen = Errors.GetWarningsDescriptionSummary();

            foreach (MdeBelegPositionReferenz r in Referenzen)
                r.SynchErrors();
        }

        /// <summary>
        /// Both arguments must be non-null, as their members are read right away. The article's
        /// number, texts, obligation flags and the variant's id and EAN replace the current values.
        /// </summary>
        public void SetArtikel(ArtikelItem artikel, ArtikelVariantItem auspraegung)
        {
            ArtikelItem = artikel;
            ArtikelVariantenItem = auspraegung;
            Artikelnummer = ArtikelItem.Artikelnummer;
            AuspraegungID = ArtikelVariantenItem.AuspraegungID;
            Bezeichnung1 = ArtikelItem.Bezeichnung1;
            Bezeichnung2 = ArtikelItem.Bezeichnung2;
            Nachweispflicht = ArtikelItem.Nachweispflicht;
            Chargenpflicht = ArtikelItem.Chargenpflicht;
            EANNummer = ArtikelVariantenItem.EANNummer;

            // FarbeIDHex is only overwritten when the article has that user field, so otherwise
            // the earlier value is kept.
            if (ArtikelItem.UserDefinedFields.Contains("USER_FarbeIDHex"))
                FarbeIDHex = (string)ArtikelItem.UserDefinedFields["USER_FarbeIDHex"].Value;
        }

        [SqlIgnorePropertyAttribute]
        public MengenCalculator MengenCalculator
        {
            get
            {
                // A new calculator is built on each read; without an article there is nothing to
                // calculate from.
                if (ArtikelItem == null)
                    return null;

                var calc = new MengenCalculator(ArtikelItem);
                // A null MengeArt is treated as the enum's default value, and a value matching no
                // case returns a calculator set up only from the article.
                switch (MengeArt.GetValueOrDefault())
                {
                    case ArtikelMengenart.Basismengeneinheit:
                        calc.MengeBasisMe = Mengeneinheit;
                        // If the position's unit is the article's own base unit, the article's
                        // decimal places apply (missing counts as 0); any other unit uses the
                        // stored MengeNKS.
                        calc.MengeBasisNks = Mengeneinheit == ArtikelItem.Basismengeneinheit ? ArtikelItem.DezimalstellenBasis ?? 0 : MengeNKS;
                        break;
                    case ArtikelMengenart.Verkaufsmengeneinheit:
                        calc.MengeVkMe = Mengeneinheit;
                        calc.MengeVkNks = Mengeneinheit == ArtikelItem.Verkaufsmengeneinheit ? ArtikelItem.DezimalstellenVK ?? 0 : MengeNKS;
                        // The article's factor is used only when the unit is the article's sales
                        // unit; otherwise the stored MengeUmrechnung applies. Example: sales unit
                        // matches and UmrechnungsfaktorVK is null, so 0m is taken and the next
                        // check turns it into 1.
                        calc.MengeVkUmrechnung = Mengeneinheit == ArtikelItem.Verkaufsmengeneinheit ? ArtikelItem.UmrechnungsfaktorVK ?? 0m : MengeUmrechnung;
                        // A factor of 0 is replaced by 1, so the calculator always gets a non-zero
                        // factor.
                        if (calc.MengeVkUmrechnung == 0)
                            calc.MengeVkUmrechnung = 1;
                        break;
                    case ArtikelMengenart.Lagermengeneinheit:
                        calc.MengeLagerMe = Mengeneinheit;
                        // Same rule as the sales case, using the article's stock unit, its decimal
                        // places and UmrechnungsFaktorLME.
                        calc.MengeLagerNks = Mengeneinheit == ArtikelItem.Lagermengeneinheit ? ArtikelItem.DezimalstellenLager ?? 0 : MengeNKS;
                        calc.MengeLagerUmrechnung = Mengeneinheit == ArtikelItem.Lagermengeneinheit ? ArtikelItem.UmrechnungsFaktorLME ?? 0m : MengeUmrechnung;
                        if (calc.MengeLagerUmrechnung == 0)
                            calc.MengeLagerUmrechnung = 1;
                        break;
                    case ArtikelMengenart.Verpackungseinheitmengeneinheit:
                        calc.MengeVpMe = Mengeneinheit;
                        calc.MengeVpNks = MengeNKS;
                        calc.MengeVpNks = Mengeneinheit == ArtikelItem.VerpackungseinheitVK ? ArtikelItem.DezimalstellenVK ?? 0 : MengeNKS;
                        // For the packaging unit, the article's packaging-to-sales factor is used
                        // only when the unit equals VerpackungseinheitVK.
                        calc.MengeVpUmrechnung = Mengeneinheit == ArtikelItem.VerpackungseinheitVK ? ArtikelItem.UmrechnungsfaktorVPVK ?? 0m : MengeUmrechnung;
                        if (calc.MengeVpUmrechnung == 0)
                            calc.MengeVpUmrechnung = 1;
                        break;
                }
                return calc;
            }
        }

        /// <summary>
        /// Updates Keys in sub-entities, for example after relocation.
        /// </summary>
        public void UpdateKeys()
        {
            // Properties, load carriers and images get all six key fields of this position so
            // their rows match it when saved.
            foreach (var e in Eigenschaften)
            {
                e.Mandant = Mandant;
                e.MdeBelID = MdeBelID;
                e.MachineID = MachineID;
                e.MdeBelPosID = MdeBelPosID;
                e.SessionID = SessionID;
                e.AenderungsNr = AenderungsNr;
            }

            foreach (var l in Ladungstraegers)
            {
                l.Mandant = Mandant;
                l.MdeBelID = MdeBelID;
                l.MachineID = MachineID;
                l.MdeBelPosID = MdeBelPosID;
                l.SessionID = SessionID;
                l.AenderungsNr = AenderungsNr;
            }

            // Bilder is filtered from the parent using the current keys, so only images whose keys
            // already match are updated here; the document's UpdateKeys gives a renumbered
            // position's images its new id first.
            foreach (var b in Bilder)
            {
                b.Mandant = Mandant;
                b.MdeBelID = MdeBelID;
                b.MachineID = MachineID;
                b.MdeBelPosID = MdeBelPosID;
                b.SessionID = SessionID;
                b.AenderungsNr = AenderungsNr;
            }

            // Sub-positions only take this position's id as their parent link; their own keys are
            // not changed here.
            foreach (var sp in SubPositionen)
            {
                sp.MdeBelPosStID = MdeBelPosID;
            }

            // cnt is the 1-based position in Referenzen and fills ReferenzBelPosID only where it
            // is still 0. Example: the third reference with id 0 gets 3, while one that already
            // has 7 keeps 7.
            var cnt = 0;
            foreach (var r in Referenzen)
            {
                cnt++;
                r.Mandant = Mandant;
                r.MdeBelID = MdeBelID;
                r.MachineID = MachineID;
                r.MdeBelPosID = MdeBelPosID;
                r.SessionID = SessionID;
                r.AenderungsNr = AenderungsNr;

                if (r.ReferenzBelPosID == 0)
                    r.ReferenzBelPosID = cnt;

                // Each reference then passes the keys on to its own children.
                r.UpdateKeys();
            }
        }
    }
}
