/*
 * Stores and reads framework contracts with their positions in the ELBELORRahmenvertrag tables,
 * and fills contract data into the long texts of document positions. Insert writes a new contract
 * head and then each of its positions, linking them by the head id. GetAvailableRahmenvertraege
 * loads the matching contracts, then their positions, then the linked process positions, and hangs
 * each level onto its parent so that RahmenvertragItem.GGGeliefert can sum delivered quantities. A
 * contract is attached to a BelegPosition under the key "belnetorRahmenvertrag"; UpdateText reads
 * it back, replaces the placeholders in the position's three long texts and writes them to the
 * document position table.
 */
namespace belnetor.Sage100.Integration.Rahmenvertrag
{
    using belnetor.Sage100.Integration.Data;
    using belnetor.Shared.Data;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Wawi.BelegEngine;
    using Renlarex.OfficeLine.Wawi.Tools;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public static class RahmenvertragData
    {
        /// <summary>
        /// Mandant property id whose value names the text block that GetRavTextStandard looks up in
        /// ELBELORTextbausteine.
        /// </summary>
        public const int ManPropRahmenvertragTextBaustein = 53502;
        /// <summary>
        /// Fallback template used when no text block is configured or none exists for the language;
        /// it carries every placeholder below except the document number.
        /// </summary>
        public static readonly string RahmenvetragTextStandart =
            $"Rahmenvertrag.: [Rahmenvertrag - Id]{Environment.NewLine}" +
            $"Vertragsnummer.{Environment.NewLine}" +
            $"............extern: [Rahmenvertrag - VertragsnummerExtern]{Environment.NewLine}" +
            $"Bezeichnung.....: [Rahmenvertrag - Bezeichnung1]{Environment.NewLine}" +
            $"....................: [Rahmenvertrag - Bezeichnung2]{Environment.NewLine}" +
            $"Vertragsbeginn..: [Rahmenvertrag - Vertragsbeginn]{Environment.NewLine}" +
            $"Vertragsende....: [Rahmenvertrag - Vertragsende]{Environment.NewLine}" +
            $"Vertragsmenge..: [Rahmenvertrag - Rahmenmenge]";

        /// <summary>
        /// Placeholder tokens that SynchRahmenVertragText replaces; the match is exact and
        /// case-sensitive, so a template must use exactly these spellings.
        /// </summary>
        private const string TXT_PH_RavRavId = "[Rahmenvertrag - Id]";
        private const string TXT_PH_RavBelegNr = "[Rahmenvertrag - Belegnummer]";
        private const string TXT_PH_RavVertNrExtern = "[Rahmenvertrag - VertragsnummerExtern]";
        private const string TXT_PH_RavBez1 = "[Rahmenvertrag - Bezeichnung1]";
        private const string TXT_PH_RavBez2 = "[Rahmenvertrag - Bezeichnung2]";
        private const string TXT_PH_RavBeginn = "[Rahmenvertrag - Vertragsbeginn]";
        private const string TXT_PH_RavEnde = "[Rahmenvertrag - Vertragsende]";
        private const string TXT_PH_RavMenge = "[Rahmenvertrag - Rahmenmenge]";

        /// <summary>
        /// Writes only new contracts: an item whose Id is already positive returns at once, so
        /// neither its head nor its positions are written again.
        /// </summary>
        public static void Insert(Mandant man, RahmenvertragItem Item)
        {
            if (Item.Id > 0)
                return;
            
            // The head id is taken before the insert because each position row needs it as its
            // RahmenId.
            Item.Id = man.MainDevice.GetTanClonedConnection(man.Id, "ELBELORRahmenvertrag");
            var sqlCmd = SqlBuilder.GetSqlInsertString<RahmenvertragItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), "ELBELORRahmenvertrag");
            man.MainDevice.Execute(sqlCmd, Item);
            // The position insert statement is built once and reused for every position; an empty
            // PositionItems list writes the head alone.
            sqlCmd = SqlBuilder.GetSqlInsertString<RahmenvertragPositionItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), "ELBELORRahmenvertragPositionen");
            foreach (var pos in Item.PositionItems)
            {
                pos.RahmenId = Item.Id;
                // Each position gets its own id from the same call used for the head, here keyed
                // on the position table.
                pos.RavPosId = man.MainDevice.GetTanClonedConnection(man.Id, "ELBELORRahmenvertragPositionen");
                man.MainDevice.Execute(sqlCmd, pos);
            }
        }

        /// <summary>
        /// Returns the contract text template for a language, falling back first on mandant
        /// property 22 for the language and then on the built-in default text.
        /// </summary>
        public static SageTextItem GetRavTextStandard(Mandant man, string sprache)
        {
            if (string.IsNullOrWhiteSpace(sprache)) sprache = ConversionHelper.ToString(man.PropertyManager.GetValue(22));

            var textBaustein = ConversionHelper.ToString(man.PropertyManager.GetValue(ManPropRahmenvertragTextBaustein));
            // With no text block configured, only Text is set, so the HTML and RTF variants of the
            // returned item stay unset.
            if (string.IsNullOrWhiteSpace(textBaustein)) return new SageTextItem() {  Text = RahmenvetragTextStandart };

            // Reads with readuncommitted, so the lookup does not wait on locks; only Klasse 2
            // blocks in the requested language match.
            const string sqlZusatztext =
                @"select Text, TextHTML, TextRTF from ELBELORTextbausteine with (readuncommitted) " +
                "where Textbaustein = @textBausteinName and Klasse = 2 and Sprache = @sprache";

            var result = man.MainDevice.QueryFirstOrDefault<SageTextItem>(sqlZusatztext, new { textBausteinName = textBaustein, sprache });
            // A configured block that has no row for this language also yields the default text.
            return result ?? new SageTextItem() { Text = RahmenvetragTextStandart };
        }

        /// <summary>
        /// Replaces the contract placeholders in a text. Null or blank text is returned unchanged.
        /// The belegnummer argument replaces the document number placeholder.
        /// </summary>
        public static string SynchRahmenVertragText(string text, string belegnummer, RahmenvertragItem item)
        {
            if (string.IsNullOrWhiteSpace(text)) return text;

            // String.Replace removes a placeholder when the new value is null, so missing contract
            // fields leave no token behind.
            text = text.Replace(TXT_PH_RavRavId, item.Id.ToString());
            text = text.Replace(TXT_PH_RavBelegNr, belegnummer);
            text = text.Replace(TXT_PH_RavVertNrExtern, item.VertragsnummerExtern);
            text = text.Replace(TXT_PH_RavBez1, item.Bezeichnung1);
            text = text.Replace(TXT_PH_RavBez2, item.Bezeichnung2);
            // A missing date is formatted as the short date of DateTime.MinValue instead of being
            // left empty; the format follows the current culture.
            text = text.Replace(TXT_PH_RavBeginn, item.Vertragsbeginn.GetValueOrDefault().ToShortDateString());
            text = text.Replace(TXT_PH_RavEnde, item.Vertragsende.GetValueOrDefault().ToShortDateString());
            // A null Rahmenmenge gives an empty string, so the placeholder simply disappears.
            text = text.Replace(TXT_PH_RavMenge, item.Rahmenmenge.ToString());

            return text;
        }

        /// <summary>
        /// Attaches the contract to the position's property bag, replacing any contract stored
        /// there earlier.
        /// </summary>
        public static void SetRahmenvertrag(BelegPosition belPos, RahmenvertragItem rahmenvertrag)
        {
            belPos.GARRITIXProperties.ObjectValues["belnetorRahmenvertrag"] = rahmenvertrag;
        }

        /// <summary>
        /// Returns null both when no contract was attached and when the stored value is not a
        /// RahmenvertragItem.
        /// </summary>
        public static RahmenvertragItem GetRahmenvertrag(BelegPosition belPos)
        {
            if (!belPos.GARRITIXProperties.ExistParameter("belnetorRahmenvertrag")) return null;

            return belPos.GARRITIXProperties.ObjectValues["belnetorRahmenvertrag"] as RahmenvertragItem;
        }

        /// <summary>
        /// Finds contracts for one account, article and variant that are valid on the given date,
        /// not ended and active, ordered by start date and then Id.
        /// </summary>
        public static IEnumerable<RahmenvertragItem> GetAvailableRahmenvertraege(Mandant man, Erfassungsart erfassungsart, string konto, string artikelnummer, int auspraegungId, DateTime datum)
        {
            // KHKVK maps to "VK"; every other capture type is treated as purchasing, "EK".
            var typ = (erfassungsart == Erfassungsart.KHKVK) ? "VK" : "EK";
            var sql =
                @"select * from ELBELORRahmenvertrag with (readuncommitted) " +
                @"where Mandant = @Mandant and Typ = @typ and IstBeendet != -1 and Vertragsbeginn <= cast(@datum as date) and Vertragsende >= cast(@datum as date) " +
                @"and Kto = @konto and Artikelnummer = @artikelnummer and AuspraegungId = @auspraegungId and Aktiv = -1 order by Vertragsbeginn, Id";

            var rav = man.MainDevice.Query<RahmenvertragItem>(sql, new { Mandant = man.Id, typ, konto, artikelnummer, auspraegungId, datum });
            // Positions and their linked process positions are fetched in one query per level for
            // all contracts, then grouped in memory below.
            var allpos = GetPositionen(man, erfassungsart, rav.Select(r => r.Id).ToArray());
            var allpovs = GetVorgangePositionen(man, erfassungsart, allpos.Select(p => p.RavPosId).ToArray());

            foreach (var rahmen in rav)
            {
                // Grouping by RahmenId and RavPosId replaces whatever lists the items held before.
                rahmen.PositionItems = allpos.Where(p => p.RahmenId == rahmen.Id).ToList();
                foreach (var rPos in rahmen.PositionItems)
                {
                    rPos.VorgangPositions = allpovs.Where(v => v.RavPosId == rPos.RavPosId).ToList();
                }
            }

            return rav;
        }

        internal static IEnumerable<RahmenvertragPositionItem> GetPositionen(Mandant man, Erfassungsart erfassungsart, int[] ravIds)
        {
            const string sql =
                @"select * from ELBELORRahmenvertragPositionen with (readuncommitted) " +
                @"where mandant = @mandant and RahmenId in @ravIds";

            return man.MainDevice.Query<RahmenvertragPositionItem>(sql, new { mandant = man.Id, ravIds });
        }

        /// <summary>
        /// Loads the process positions linked to the given contract positions, together with their
        /// ordered, delivered, returned and invoiced quantities.
        /// </summary>
        internal static IEnumerable<RahmenvertagPositionVorgangPositionItem> GetVorgangePositionen(Mandant man, Erfassungsart erfassungsart, int[] ravPosIds)
        {
            var belegtyp = (erfassungsart == Erfassungsart.KHKVK) ? "VK" : "EK";
            // The process position table name is built from belegtyp, giving the VK or the EK
            // table; each result row carries the RavPosId it was linked through.
            var sql = "select rvp.RavPosId, vp.VorPosID, vp.Mandant, vp.PosType, vp.VorID, vp.Artikelnummer, vp.AuspraegungID, vp.GGBestellt, vp.GGGeliefert, vp.GGRetour, vp.GGBerechnet " +
                $"from ELBELOR{belegtyp}VorgaengePositionen vp " +
                "inner join ELBELORRahmenvertragPosVorgaenge rvvp " +
                "   on vp.Mandant = rvvp.Mandant and vp.VorPosID = rvvp.VorPosId " +
                "inner join ELBELORRahmenvertragPositionen rvp " +
                "   on rvp.Mandant = rvvp.Mandant and rvp.RavPosId = rvvp.RavPosId " +
                "where rvvp.Mandant = @mandant and rvvp.RavPosId in @ravPosIds";
            return man.MainDevice.Query<RahmenvertagPositionVorgangPositionItem>(sql, new { mandant = man.Id, ravPosIds });
        }

        /// <summary>
        /// Refreshes the placeholders only in additional-text positions that carry a contract; all
        /// other positions are left untouched.
        /// </summary>
        internal static void UpdateText(Mandant man, BelegPosition belPos)
        {
            if (belPos.Positionstyp != Positionstyp.Zusatztext) return;

            var rav = GetRahmenvertrag(belPos);
            if (rav == null) return;

            // The document number placeholder is filled with the parent document's formatted
            // number in all three text variants.
            belPos.Langtext = SynchRahmenVertragText(belPos.Langtext, belPos.Parent.BelegnummerFormatiert, rav);
            belPos.LangtextHtml = SynchRahmenVertragText(belPos.LangtextHtml, belPos.Parent.BelegnummerFormatiert, rav);
            belPos.LangtextRtf = SynchRahmenVertragText(belPos.LangtextRtf, belPos.Parent.BelegnummerFormatiert, rav);

            // KHKEK writes to the purchasing position table; every other capture type writes to
            // the sales table.
            var table = (belPos.Erfassungsart == Erfassungsart.KHKEK) ? "KHKEKBelegePositionen" : "KHKVKBelegePositionen";
            var sql = $"update {table} set Langtext = @langtext, LangtextHTML = @langtextHtml, LangtextRTF = @langtextRtf " +
                "where Mandant = @mandant and BelPosId = @belPosId";

            // Persists the three texts at once by the position's Handle, matched against BelPosId
            // for this mandant.
            man.MainDevice.Execute(sql, new { mandant = man.Id, belPosId = belPos.Handle, belPos.Langtext, belPos.LangtextHtml, belPos.LangtextRtf });
        }
    }

    /// <summary>
    /// One row of ELBELORRahmenvertrag plus the positions and process positions loaded with it; the
    /// UDF class name is "Rahmenvertrag".
    /// </summary>
    public class RahmenvertragItem : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Backing fields for the two conversion factors; zero is treated as unset.
        /// </summary>
        private decimal _ekvkUmrechnung;
        private decimal _ekvkvpUmrechnung;

        public override string UserDefinedFieldsClassName => "Rahmenvertrag";

        public int Id { get; set; }
        public short Mandant { get; set; }
        public string Typ { get; set; }
        public string Matchcode { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Kto { get; set; }
        public decimal? Rahmenmenge { get; set; }
        /// <summary>
        /// Base quantity of the contract: for VK both factors apply, otherwise only
        /// UmrechnungsfaktorVKEK. With Rahmenmenge 10, VKEK 2 and VPVKEK 3, VK gives 10 * 2 * 3 =
        /// 60 and EK gives 10 * 2 = 20; a null Rahmenmenge gives 0.
        /// </summary>
        [SqlIgnoreProperty]
        public decimal? Rahmenmengebasis => (Typ == "VK") ? Rahmenmenge.GetValueOrDefault() * UmrechnungsfaktorVKEK * UmrechnungsfaktorVPVKEK : Rahmenmenge.GetValueOrDefault() * UmrechnungsfaktorVKEK;
        public decimal? Rahmenpreis { get; set; }
        public string Wkz { get; set; }
        public DateTime? Vertragsbeginn { get; set; }
        public DateTime? Vertragsende { get; set; }
        public int? BelID { get; set; }
        public int? BelPosID { get; set; }
        public int? Belegnummer { get; set; }
        public short? Ueberbuchbar { get; set; }
        public short? IstBeendet { get; set; }
        public DateTime? Erstellt { get; set; }
        public string ErstelltBearbeiter { get; set; }
        public DateTime? Geaendert { get; set; }
        public string GeaendertBearbeiter { get; set; }
        public DateTime? Beendetdatum { get; set; }
        public bool IstAbrufErstellt { get; set; }
        public int? BelIdAbruf { get; set; }
        public string VertragsnummerExtern { get; set; }
        public bool Aktiv { get; set; }
        public string MengeneinheitVKEK { get; set; }
        public string VerpackungseinheitVKEK { get; set; }
        public short PreiseinheitVKEK { get; set; }
        /// <summary>
        /// Returns 1 when the stored factor is zero, so an unset factor leaves the quantity
        /// unchanged instead of zeroing it.
        /// </summary>
        public decimal UmrechnungsfaktorVKEK { get { return (this._ekvkUmrechnung == decimal.Zero) ? 1 : this._ekvkUmrechnung; } set { this._ekvkUmrechnung = value; } }
        public decimal UmrechnungsfaktorVPVKEK { get { return (this._ekvkvpUmrechnung == decimal.Zero) ? 1 : this._ekvkvpUmrechnung; } set { this._ekvkvpUmrechnung = value; } }
        public decimal Mindestbestellmenge { get; set; }
        public short Wiederbeschaffungszeit { get; set; }
        public short Vorgangsverhalten { get; set; }
        public short Dispoverhalten { get; set; }
        public string Rahmenvertragstext { get; set; }
        public string Dimensionstext { get; set; }
        public string Langtext { get; set; }
        public string Werkschluessel { get; set; }
        public string Abladestelle { get; set; }
        public int VorschauzeitWochen { get; set; }
        public decimal ProtokollschwelleProzent { get; set; }
        public DateTime? NullstellungDatum { get; set; }
        public decimal Vortragsmenge { get; set; }
        public string RahmenvertragstextHTML { get; set; }
        public string RahmenvertragstextRTF { get; set; }
        public string DimensionstextHTML { get; set; }
        public string DimensionstextRTF { get; set; }
        public string LangtextHTML { get; set; }
        public string LangtextRTF { get; set; }
        public int DFUErstellung { get; set; }
        public int Anlieferintervall { get; set; }
        public int Abruftag { get; set; }
        public int StapelId { get; set; }
        public int Fertigungsfreigabe { get; set; }
        public int Materialfreigabe { get; set; }
        public string Verwendungsschluessel { get; set; }
        public string Kontierungssschluessel { get; set; }
        public int BelIdLetzterEingang { get; set; }
        public DateTime? LetzterEingangErfassung { get; set; }
        public decimal MengeLetzterEingang { get; set; }
        public string ZeichenKunde { get; set; }
        public decimal Eingangsfortschrittszahl { get; set; }
        public int BelIdAbrufAlt { get; set; }
        [SqlIgnoreProperty]
        public string BelegCreationFailedFehler { get; set; }

        /// <summary>
        /// Sums GGGeliefert over all process positions of all positions, counting null as 0; it is
        /// 0 until GetAvailableRahmenvertraege has filled the lists.
        /// </summary>
        [SqlIgnoreProperty]
        public decimal GGGeliefert => this.PositionItems.SelectMany(p => p.VorgangPositions).Sum(vp => vp.GGGeliefert.GetValueOrDefault());
        /// <summary>
        /// Starts as an empty list, so Insert and GGGeliefert work on a newly created item without
        /// a null check.
        /// </summary>
        [SqlIgnoreProperty]
        public List<RahmenvertragPositionItem> PositionItems { get; set; } = new List<RahmenvertragPositionItem>();
        [SqlIgnoreProperty]
        public Dictionary<string, Renlarex.OfficeLine.Shared.ParameterBag> KeyValues { get; } = new Dictionary<string, Renlarex.OfficeLine.Shared.ParameterBag>();
    }
}
