/*
 * Builds a disposition batch (Dispostapel) from a prepared MDE document. Initialize reads four
 * settings from the document type's command string. Preparing creates the batch through a
 * DispostapelManager, adds the document's location, and copies header dates. It then adds one
 * batch position per article line with a non-zero base quantity. Executing runs the base step and
 * then the manager. The batch identifier comes from a configured template, or else from the
 * highest existing "MdeKW<week>.<nn>" identifier plus one; stapelMgr exists only after Preparing
 * has run InitStapel.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Telrirel.Dispostapel;
using System.Globalization;
using Renlarex.OfficeLine.Shared;
using belnetor.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine.Commands;
using belnetor.Sage100.Wawi.Mde.Helpers;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Mde;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public class MdeBuildDispoStapel : MdeBuildBase
    {

        private bool mindestBestellmenge;
        private bool gebindefaktor;
        private bool validateLieferant;
        private string stapelkennung;

        private DispostapelManager stapelMgr;

        /// <summary>
        /// Returns the ISO 8601 week number only, not the week-based year. Shifting a Monday to
        /// Wednesday by three days keeps the date in the same Monday-to-Sunday week but moves it
        /// onto or past that week's Thursday. So a late-December Monday whose week's Thursday lies
        /// in the new year gets week 1 instead of 53 from GetWeekOfYear.
        /// </summary>
        private static int GetIso8601WeekOfYear(DateTime date)
        {
            var day = CultureInfo.InvariantCulture.Calendar.GetDayOfWeek(date);
            if ((int)day >= (int)DayOfWeek.Monday && (int)day <= (int)DayOfWeek.Wednesday)
            {
                date = date.AddDays(3);
            }

            return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(
                date, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday);
        }

        private void InitStapel()
        {
            // Both date arguments receive the prepared document's Belegdatum; a missing date
            // becomes DateTime's default value, and the two flags come from Initialize.
            stapelMgr = new DispostapelManager(Mandant);
            stapelMgr.CreateDispoStapel(GetStapelKennung(), VorbereiteterBeleg.Belegdatum.GetValueOrDefault(), VorbereiteterBeleg.Belegdatum.GetValueOrDefault(), mindestBestellmenge, gebindefaktor);

        }

        private void InitStapelStandorte()
        {
            // A blank location adds no Standort; this relies on stapelMgr already created by
            // InitStapel.
            if (string.IsNullOrWhiteSpace(VorbereiteterBeleg.Standort))
                return;
            stapelMgr.AddStandort(VorbereiteterBeleg.Standort);
        }

        private string GetStapelKennung()
        {
            // A configured Stapelkennung takes precedence; the week-counter search below runs only
            // when none is set.
            if (!string.IsNullOrWhiteSpace(stapelkennung))
                return GetStapelKennungFormatted();

            // In SQL Server LIKE, "[0-9][0-9]" requires exactly two digits after the dot, so
            // searching week 1 does not match identifiers of week 12; the week number itself is
            // not zero-padded.
            var searchKw = $"MdeKW{GetIso8601WeekOfYear(Beleg.Belegdatum.GetValueOrDefault())}.[0-9][0-9]";
            // Ordering descending by the text returns the highest two-digit suffix for this
            // Mandant and week.
            string strSQL = "select top 1 Stapelkennung from ELBELORDispostapel with (readuncommitted) where Mandant = @manId and Stapelkennung like @searchWildcard order by Stapelkennung desc";
            string lfdNrString = belnetor.Sage100.Integration.Data.GenericDeviceDapper.QueryFirstOrDefault<string>(Mandant.MainDevice, strSQL, new { manId = Mandant.Id, searchWildcard = searchKw }); //ALWAYS MD

            // Example: the highest match "MdeKW7.04" splits into "MdeKW7" and "04", giving 4 + 1 =
            // 5 and the result "MdeKW7.05"; with no match the count starts at 1, giving
            // "MdeKW7.01".
            int lfdNr = 1;
            if (!string.IsNullOrEmpty(lfdNrString))
            {
                var stapelSplit = lfdNrString.Split('.');
                lfdNr = Renlarex.Core.Tools.ConversionHelper.ToInt32(stapelSplit[stapelSplit.Length - 1]) + 1;
            }

            return $"MdeKW{GetIso8601WeekOfYear(Beleg.Belegdatum.GetValueOrDefault())}.{lfdNr.ToString("00")}";
        }

        private string GetStapelKennungFormatted()
        {

            // A template without "{" is used unchanged, keeping its original case.
            if (!stapelkennung.Contains("{"))
                return stapelkennung;

            var kw = GetIso8601WeekOfYear(Beleg.Belegdatum.GetValueOrDefault());
            // The whole template is lowercased so placeholders match in any case; the result stays
            // lowercase except for the substituted values.
            var stk = stapelkennung.ToLower();

            // With {KW} in the template, the running number is drawn under a key containing
            // Belegjahr and week, so each week has its own sequence; otherwise one key serves all
            // batches.
            if (stk.Contains("{KW}".ToLower()))
                stk = stk.Replace("{LfdNr}".ToLower(), belnetor.Sage100.Integration.Data.GenericDeviceDapper.GetAbaTan(Mandant.MainDevice, Mandant.Id, null, $"abaMdeDispoStapel::{Beleg.Belegjahr.GetValueOrDefault()}::{kw}", 1).ToString()); //ALWAYS MD
            else
                stk = stk.Replace("{LfdNr}".ToLower(), belnetor.Sage100.Integration.Data.GenericDeviceDapper.GetAbaTan(Mandant.MainDevice, Mandant.Id, null, "abaMdeDispoStapel", 1).ToString()); //ALWAYS MD
            // Example: template "Mde-{KW}-{LfdNr}" in week 7 with drawn number 3 yields "mde-7-3".
            stk = stk.Replace("{KW}".ToLower(), kw.ToString());
            stk = stk.Replace("{MdeUser}".ToLower(), MdeUser.UserName);
            stk = stk.Replace("{MdeUserBezeichnung}".ToLower(), MdeUser.Description);
            return stk;
        }

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

            // Both the command and each parameter name are lowercased before lookup, so the
            // setting names match regardless of case.
            mindestBestellmenge = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(MdeBelegart.Command.ToLower(), "MindestBestellmenge".ToLower()));
            gebindefaktor = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(MdeBelegart.Command.ToLower(), "GebindefaktorPruefen".ToLower()));
            validateLieferant = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(MdeBelegart.Command.ToLower(), "ValidateLieferant".ToLower()));
            stapelkennung = Renlarex.Core.Tools.ConversionHelper.ToString(Renlarex.Core.Tools.Expression.GetParameter(MdeBelegart.Command.ToLower(), "Stapelkennung".ToLower()));

        }

        protected override void Preparing()
        {
            // InitStapel must come first, because InitStapelStandorte and both UpdateFields
            // overloads use stapelMgr and its DispoStapel.
            InitStapel();
            InitStapelStandorte();
            UpdateFields();
            belnetor.Mde.MdeBelegPosition mdeBelegPos;
            // Only article lines with a non-zero base quantity become batch positions; lines of
            // other types are not added.
            foreach (var mdePos in VorbereiteterBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Artikel && p.MengeBasis != 0))
            {
                // Positions that are not MdeBelegPosition instances are skipped.
                if ((mdeBelegPos = mdePos as belnetor.Mde.MdeBelegPosition) == null)
                    continue;

                string kommentar = null;
                var stapelPos = stapelMgr.CreatePosition(kommentar, mdePos.Artikelnummer, mdePos.AuspraegungID, mdeBelegPos.MengeBasis.GetValueOrDefault(), validateLieferant);
                // When CreatePosition returns null, the line is left out of the batch.
                if (stapelPos == null)
                    continue;

                // Line fields are set before the position is added to Stapelpositionen.
                UpdateFields(mdeBelegPos, stapelPos);
                stapelMgr.Stapelpositionen.Add(stapelPos);
            }
        }

        protected override bool SecurityValidation()
        {
            // The base check runs first; failing it, or the licence check for mobile trade data
            // capture, returns false.
            if (!base.SecurityValidation())
                return false;
            if (!SecurityHelper.LicValidDevice(Mandant, Errors, "mobile Datenerfassung Handel", belnetor.Mde.SecurityParameter.SecurityApps.MdeHandel, VorbereiteterBeleg.MachineID, MdeUser))
                return false;
            return true;
        }

        protected override void Executing()
        {
            base.Executing();
            // The batch built in Preparing is processed only after the base execution step.
            stapelMgr.Execute();
        }

        private void UpdateFields()
        {
            // Each header date is taken only when the user field exists and holds a valid date;
            // the week is then computed from the stored value with DIN 1355 week numbering.
            if (VorbereiteterBeleg.UserDefinedFields.Contains("USER_Bestelltermin") && Renlarex.Core.Tools.DateTimeHelper.IsValidDate(VorbereiteterBeleg.UserDefinedFields["USER_Bestelltermin"].Value))
            {
                stapelMgr.DispoStapel.Bestelltermin = Renlarex.Core.Tools.ConversionHelper.ToDateTime(VorbereiteterBeleg.UserDefinedFields["USER_Bestelltermin"].Value);
                stapelMgr.DispoStapel.Bestellwoche = Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(stapelMgr.DispoStapel.BestellterminValue).ToInt32;
            }

            if (VorbereiteterBeleg.UserDefinedFields.Contains("USER_Dispotermin") && Renlarex.Core.Tools.DateTimeHelper.IsValidDate(VorbereiteterBeleg.UserDefinedFields["USER_Dispotermin"].Value))
            {
                stapelMgr.DispoStapel.Dispotermin = Renlarex.Core.Tools.ConversionHelper.ToDateTime(VorbereiteterBeleg.UserDefinedFields["USER_Dispotermin"].Value);
                stapelMgr.DispoStapel.Dispowoche = Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(stapelMgr.DispoStapel.DispoterminValue).ToInt32;
            }
        }

        private void UpdateFields(MdeBelegPosition mdePos, Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenItem stapelPos)
        {
            // The order number is copied only when it is non-blank.
            if (mdePos.UserDefinedFields.Contains("USER_Bestellnummer") && !string.IsNullOrWhiteSpace(Renlarex.Core.Tools.ConversionHelper.ToString(mdePos.UserDefinedFields["USER_Bestellnummer"].Value)))
                stapelPos.Bestellnummer = Renlarex.Core.Tools.ConversionHelper.ToString(mdePos.UserDefinedFields["USER_Bestellnummer"].Value);

            if (mdePos.UserDefinedFields.Contains("USER_Liefertermin") && Renlarex.Core.Tools.DateTimeHelper.IsValidDate(mdePos.UserDefinedFields["USER_Liefertermin"].Value))
            {
                stapelPos.Liefertermin = Renlarex.Core.Tools.ConversionHelper.ToDateTime(mdePos.UserDefinedFields["USER_Liefertermin"].Value);
                stapelPos.Lieferwoche = Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(stapelPos.LieferterminValue).ToInt32;
            }

            // Cost centre and cost unit are copied from the header only when non-blank, so
            // otherwise the position keeps the value CreatePosition gave it.
            if (!string.IsNullOrWhiteSpace(VorbereiteterBeleg.Kostenstelle))
                stapelPos.Kostenstelle = VorbereiteterBeleg.Kostenstelle;

            if (!string.IsNullOrWhiteSpace(VorbereiteterBeleg.Kostentraeger))
                stapelPos.Kostentraeger = VorbereiteterBeleg.Kostentraeger;

            // The project number is always copied, even when empty.
            stapelPos.Projektnummer = VorbereiteterBeleg.Projektnummer;
        }

    }
}
