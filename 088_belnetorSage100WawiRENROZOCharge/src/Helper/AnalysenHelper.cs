/*
 * Creates analysis rows for a batch from the characteristics set up on its article or on an
 * account, and judges the analyses already on a batch. Both copy overloads funnel into Copy. Copy
 * reads the characteristic definitions and skips those already present, inactive, excluded by the
 * mode or not yet due by interval, then inserts the new rows after the reader is closed. The two
 * validators read the batch's analyses and answer Fehler on the first failing one. All database
 * work runs on the company's real connection inside its current transaction.
 */
using System;
using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data.FromVbNet;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper
{
    /// <summary>Outcome of a check of a batch's analyses, handed back as _CheckModus.</summary>
    public enum CheckType
    {
        Ok = 0,
        Fehler = 1
    }

    /// <summary>
    /// Puts the default analysis characteristics of an article or account onto a batch and checks a batch's analyses
    /// (the RealTimeData macros of 089), as 173's ChargenFunctions do for the Office Line screens.
    /// </summary>
    public static class AnalysenHelper
    {
        /// <summary>
        /// Marks the rows this helper creates. Without a repeat type, a characteristic already on
        /// the batch with this reference is not copied again.
        /// </summary>
        private const string Referenz = "EMPTY";

        /// <summary>Copies the characteristics of the article (or of the account) onto the batch; the number inserted.</summary>
        public static int AnalysenMerkmaleCopyDefaults(Mandant man, string artikel, int auspraegungId, string charge, string kto, ChargenAnalysenEnum.AnalysenCopyModes mode)
        {
            // Passes repeat id 0 and no repeat type, pallet or source, so every row from this
            // overload has repeat id 0.
            return Copy(man, artikel, auspraegungId, charge, kto, 0, null, null, null, mode);
        }

        /// <summary>
        /// Copies the characteristics of a repeat type onto the batch under one new repeat id (when a type is given);
        /// pallet and source of the sample go into every row.
        /// </summary>
        public static int AnalysenMerkmaleCopyDefaults(Mandant man, string artikel, int auspraegungId, string charge, int? ndPositionID, int nStatus,
            string wiederholungsTyp, string analysenInstanz, string nAnalysenInstanzID, ChargenAnalysenEnum.AnalysenCopyModes copyMode)
        {
            // The instance name goes in as the sample pallet and the instance id as the sample
            // source. Repeat id 0 makes Copy draw a new id whenever a repeat type is given.
            return Copy(man, artikel, auspraegungId, charge, null, 0, wiederholungsTyp, analysenInstanz, nAnalysenInstanzID, copyMode);
        }

        private static int Copy(Mandant man, string artikel, int auspraegungId, string charge, string kto, int wiederholungsId, string wiederholungsTyp,
            string probenPalette, string probenQuelle, ChargenAnalysenEnum.AnalysenCopyModes mode)
        {
            // Only article, account and Fill_Values modes pass. Fill_Values reads the article
            // characteristics like article mode, but because it is not article mode it also takes
            // characteristics that are not nullable.
            if (mode != ChargenAnalysenEnum.AnalysenCopyModes.AnalysenCopyModeArtikel && mode != ChargenAnalysenEnum.AnalysenCopyModes.AnalysenCopyModeKonto
                && mode != ChargenAnalysenEnum.AnalysenCopyModes.Fill_Values)
                throw new NotSupportedException(string.Format("Der Modus '{0}' wird nicht unterstützt!", mode));
            // Article and batch are both required, and an empty string counts as missing.
            if (string.IsNullOrEmpty(artikel)) throw new ArgumentNullException("Artikelnummer");
            if (string.IsNullOrEmpty(charge)) throw new ArgumentNullException("Charge");

            var conn = man.MainDevice.RealConnection();
            var trans = man.MainDevice.RealTransaction();
            // The new repeat id is drawn once per call, so all rows of one call share it. A
            // positive id from the caller is kept.
            if (wiederholungsTyp != null && wiederholungsId <= 0)
                wiederholungsId = conn.GetChargenTan(trans, "abaWiederholungsID", man.Id);

            // Account mode reads the account's characteristics for the article; every other mode
            // reads the article's characteristics filtered by repeat type.
            IGenericCommand cmd = mode == ChargenAnalysenEnum.AnalysenCopyModes.AnalysenCopyModeKonto
                ? AnalysenMerkmalFunctionsSql.KontoAnalysenMerkmaleSelectCommand(man, artikel, auspraegungId, kto, true, false)
                : AnalysenMerkmalFunctionsSql.ArtikelAnalysenMerkmaleSelectCommand(man, artikel, auspraegungId, wiederholungsTyp, false);
            // The interval counter is written back to the same table the definitions were read
            // from.
            var table = mode == ChargenAnalysenEnum.AnalysenCopyModes.AnalysenCopyModeKonto ? "abaArtikelAnalysenMerkmaleKto" : "abaArtikelAnalysenMerkmale";

            // Rows are collected first and inserted only after the reader is disposed, so no
            // insert runs while the reader is open.
            var neu = new System.Collections.Generic.List<ChargeAnalyseItem>();
            using (var reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    int merkmalId = ConversionHelper.ToInt32(reader.GetValue("MerkmalID"));
                    bool nullable = ConversionHelper.ToBoolean(reader.GetValue("Nullable"));
                    // with a repeat type a characteristic already on the batch is inserted again
                    if (wiederholungsTyp == null && ChargeAnalyseData.GetList(conn, trans, man.Id, artikel, auspraegungId, charge, merkmalId).Any(a => a.AnalysenReferenz == Referenz))
                        continue;
                    // article mode takes only the nullable characteristics, the others every active one
                    if (!ConversionHelper.ToBoolean(reader.GetValue("Aktiv")) || (mode == ChargenAnalysenEnum.AnalysenCopyModes.AnalysenCopyModeArtikel && !nullable))
                        continue;

                    // an interval N > 1 copies on every Nth call; the counter is kept on the article (account) row
                    short intervall = ConversionHelper.ToInt16(reader.GetValue("AnalyseIntervall"));
                    // With interval 3 and a stored counter of 1, the counter becomes 2, which is
                    // not due: 2 is saved and the characteristic is skipped. On the next call it
                    // becomes 3, which is due: 0 is saved and the row is copied. An interval of 0
                    // or 1 copies every time.
                    if (intervall > 1)
                    {
                        short counter = (short)(ConversionHelper.ToInt16(reader.GetValue("AnalyseIntervallCounter")) + 1);
                        bool faellig = counter >= intervall;
                        // The update keys on the article and variant of the definition row, and it
                        // is written even when the characteristic is then skipped.
                        conn.Execute("UPDATE " + table + " SET AnalyseIntervallCounter = @Counter WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID",
                            new { Counter = faellig ? (short)0 : counter, Mandant = man.Id, Artikelnummer = ConversionHelper.ToString(reader.GetValue("Artikelnummer")), AuspraegungID = ConversionHelper.ToInt32(reader.GetValue("AuspraegungID")), MerkmalID = merkmalId }, trans);
                        if (!faellig) continue;
                    }

                    // The type picks which of the three value sets is filled; any type other than
                    // date or text falls to the numeric branch.
                    var typ = (UserDefinedFieldTypEnum)ConversionHelper.ToInt16(reader.GetValue("MerkmalTyp"));
                    // Every row gets the EMPTY reference, today's date, the current time as status
                    // date, and the company user's name as editor, or null when there is no user.
                    var ana = new ChargeAnalyseItem
                    {
                        Mandant = man.Id, Artikelnummer = artikel, AuspraegungID = auspraegungId, Charge = charge, AnalysenReferenz = Referenz,
                        MerkmalID = merkmalId, Bezeichnung = ConversionHelper.ToString(reader.GetValue("Bezeichnung")),
                        MerkmalGruppe = ConversionHelper.ToInt32(reader.GetValue("MerkmalGruppe")), Testmethode = ConversionHelper.ToString(reader.GetValue("Testmethode")),
                        ProbenPalette = probenPalette, ProbenQuelle = probenQuelle, WiederholungsID = wiederholungsId, WiederholungsTyp = wiederholungsTyp,
                        Bearbeiter = man.Benutzer?.Name, StatusBearbeiter = man.Benutzer?.Name, Datum = DateTime.Today, StatusDatum = DateTime.Now
                    };
                    // Date characteristics get no starting measured value, whatever their nullable
                    // flag.
                    if (typ == UserDefinedFieldTypEnum.Date)
                    {
                        ana.SollwertDate = Date(reader, "SollwertDate"); ana.ToleranzAbsolutMinDate = Date(reader, "ToleranzAbsolutMinDate"); ana.ToleranzAbsolutMaxDate = Date(reader, "ToleranzAbsolutMaxDate");
                    }
                    else if (typ == UserDefinedFieldTypEnum.Text)
                    {
                        // A non-nullable text characteristic starts with an empty measured text; a
                        // nullable one keeps null.
                        if (!nullable) ana.IstwertText = "";
                        ana.SollwertText = Text(reader, "SollwertText"); ana.ToleranzAbsolutMinText = Text(reader, "ToleranzAbsolutMinText"); ana.ToleranzAbsolutMaxText = Text(reader, "ToleranzAbsolutMaxText");
                    }
                    else
                    {
                        // A non-nullable numeric characteristic starts at 0; a nullable one keeps
                        // null.
                        if (!nullable) ana.IstwertNum = 0m;
                        ana.SollwertNum = Num(reader, "SollwertNum"); ana.ToleranzAbsolutMinNum = Num(reader, "ToleranzAbsolutMinNum"); ana.ToleranzAbsolutMaxNum = Num(reader, "ToleranzAbsolutMaxNum");
                    }
                    neu.Add(ana);
                }
            }
            foreach (var ana in neu)
                ChargeAnalyseData.Insert(conn, trans, ana);
            // Counts the rows inserted; this is 0 when every characteristic was skipped.
            return neu.Count;
        }

        /// <summary>Fehler when an analysis of the batch lies outside its tolerance.</summary>
        public static CheckType ValidateChargenAnalysenmerkmaleAusserToleranz(Mandant man, belnetor.RENROZO.Chargen.ChargeItem chargeItem)
        {
            // Reads every analysis of the batch's article, variant and batch number.
            var analysen = ChargeAnalyseData.GetList(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, chargeItem.Artikel, chargeItem.AuspraegungId, chargeItem.Charge);
            return analysen.Any(AusserToleranz) ? CheckType.Fehler : CheckType.Ok;
        }

        /// <summary>
        /// Fehler when an analysis whose article characteristic asks for a mandatory value has none, or (mode
        /// PflichtwertInToleranz) has none inside the tolerance.
        /// </summary>
        public static CheckType ValidateChargenAnalysenmerkmalePflichtfeld(Mandant man, belnetor.RENROZO.Chargen.ChargeItem chargeItem)
        {
            var conn = man.MainDevice.RealConnection();
            var trans = man.MainDevice.RealTransaction();
            foreach (var ana in ChargeAnalyseData.GetList(conn, trans, man.Id, chargeItem.Artikel, chargeItem.AuspraegungId, chargeItem.Charge))
            {
                // A missing definition row or a null mode gives null, which becomes 0 before the
                // cast.
                var modus = (ChargenAnalysenEnum.PflichtwertModus)conn.ExecuteScalar<short?>(
                    "SELECT PflichtwertModus FROM abaArtikelAnalysenMerkmale WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID",
                    new { Mandant = man.Id, Artikelnummer = ana.Artikelnummer, AuspraegungID = ana.AuspraegungID, MerkmalID = ana.MerkmalID }, trans).GetValueOrDefault();
                if (modus == ChargenAnalysenEnum.PflichtwertModus.KeinPflichtwert)
                    continue;
                // A zero-length text counts as empty, so the empty text Copy puts on non-nullable
                // text rows still fails this check until a value is entered.
                bool leer = !ana.IstwertNum.HasValue && !ana.IstwertDate.HasValue && string.IsNullOrEmpty(ana.IstwertText);
                // Returns at the first failing analysis; the remaining ones are not checked.
                if (leer || (modus == ChargenAnalysenEnum.PflichtwertModus.PflichtwertInToleranz && AusserToleranz(ana)))
                    return CheckType.Fehler;
            }
            return CheckType.Ok;
        }

        // the flag the save stored, else the measured value against the limits that are set
        private static bool AusserToleranz(ChargeAnalyseItem a)
        {
            // A stored flag wins over the limits, and any non-zero value means out of tolerance.
            if (a.IstAusserToleranz.HasValue)
                return a.IstAusserToleranz.Value != 0;
            // With min 10 and no max, a measured 12 is inside and a measured 9 is out. A limit
            // that is not set is not checked.
            if (a.IstwertNum.HasValue)
                return (a.ToleranzAbsolutMinNum.HasValue && a.IstwertNum < a.ToleranzAbsolutMinNum) || (a.ToleranzAbsolutMaxNum.HasValue && a.IstwertNum > a.ToleranzAbsolutMaxNum);
            if (a.IstwertDate.HasValue)
                return (a.ToleranzAbsolutMinDate.HasValue && a.IstwertDate < a.ToleranzAbsolutMinDate) || (a.ToleranzAbsolutMaxDate.HasValue && a.IstwertDate > a.ToleranzAbsolutMaxDate);
            // Text analyses and analyses with no measured value are never out of tolerance here.
            return false;
        }

        /// <summary>
        /// Both DBNull and null give null; any other value is converted to a date.
        /// </summary>
        private static DateTime? Date(IGenericReader r, string name) => r.GetValue(name) is DBNull || r.GetValue(name) == null ? (DateTime?)null : ConversionHelper.ToDateTime(r.GetValue(name));
        /// <summary>
        /// DBNull gives null; any other value goes through ConversionHelper.
        /// </summary>
        private static string Text(IGenericReader r, string name) => r.GetValue(name) is DBNull ? null : ConversionHelper.ToString(r.GetValue(name));
        private static decimal? Num(IGenericReader r, string name) => r.GetValue(name) is DBNull || r.GetValue(name) == null ? (decimal?)null : ConversionHelper.ToDecimal(r.GetValue(name));
    }
}
