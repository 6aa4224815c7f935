/*
 * Wraps one Fertigungsauftrag (FaBeleg) and its article to create batches and Mhd values for it
 * and to copy feedback batches back onto it. The constructor loads the order and its article and
 * throws if either is missing, so the other methods can rely on both. A typical flow is an
 * optional SetIgnoreGedrucktKennzeichen call, then GenerateChargeMhdValidate to collect problems
 * in Errors, then GenerateChargeMhd to create the batch, store it in the order's user fields and
 * insert it when it is new. SaveChargeToFertigungsauftrag works separately on a production
 * feedback, filtered by a mandant setting and by the article's batch rule.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using ChargeGeneratorsFactory = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.ChargeGeneratorsFactory;
using belnetor.RENROZO;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.ChargenAnalysen;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Pps;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Core.Tools;
using ChargeItem = belnetor.RENROZO.Chargen.ChargeItem;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen
{
    /// <summary>
    /// Helper class for FaBeleg with charges.
    /// </summary>
    public class FaBelegHelper
    {
        #region Properties

        private readonly Mandant Mandant;
        private readonly PpsFaBelegeItem FaBeleg;
        private readonly ArtikelItem ArtikelItemFA;

        /// <summary>
        /// Set only through SetIgnoreGedrucktKennzeichen; when true, GenerateChargeMhdValidate
        /// skips the printed-flag check, so it must be set before validating.
        /// </summary>
        private bool IgnoreGedrucktKennzeichen = false;

        /// <summary>
        /// Filled by GenerateChargeMhdValidate and not cleared anywhere in this class, so entries
        /// from an earlier call stay and count in later calls.
        /// </summary>
        public ApplicationStateInfo Errors = new ApplicationStateInfo();
        #endregion

        #region Constructor

        /// <summary>
        /// Loads the order by belId, then its article via ArtikelnummerValue; a missing order or
        /// article throws ArgumentNullException, with the given text as the parameter name.
        /// </summary>
        public FaBelegHelper(Mandant mandant, int belId)
        {
            Mandant = mandant;

            FaBeleg = belnetor.Sage100.Integration.Pps.FertigungsAuftragProvider.GetFaBelegItem(Mandant, belId);

            if (FaBeleg == null)
                throw new ArgumentNullException("Fertigungsauftrag");

            ArtikelItemFA = ArtikelData.Get(
                   Mandant.MainDevice.RealConnection(),
                   Mandant.MainDevice.RealTransaction(),
                   Mandant.Id,
                   FaBeleg.ArtikelnummerValue,
                   false);

            if (ArtikelItemFA == null)
                throw new ArgumentNullException("Artikel " + FaBeleg.ArtikelnummerValue + " nicht vorhanden.");
        }

        #endregion

        #region Chargengenerleis

        /// <summary>
        /// Validation of: Chargen, Mhd, Errors...
        /// </summary>
        public bool GenerateChargeMhdValidate()
        {
            // An order that is already printed counts as an error unless the ignore flag was set
            // beforehand.
            if (!IgnoreGedrucktKennzeichen && FaBeleg.IstGedruckt)
                Errors.AppendError(25020, Properties.Resources.ErrFaPrinted, FaBeleg.BelID);

            // A non-blank USER_ChargePalVorlage is treated as an error; GenerateChargeMhd writes
            // the generated batch into this same field.
            if (!string.IsNullOrWhiteSpace(ConversionHelper.ToString(((EntityItem)FaBeleg).UserDefinedFields["USER_ChargePalVorlage"].Value)))
                Errors.AppendError(25020, Properties.Resources.ErrFaChargeExist, FaBeleg.BelID);

            // Fails for an article whose USER_ChargennummerRegel is 3.
            if (!ValidateArtikelChargenRegel(ArtikelItemFA))
                Errors.AppendError(25020, Properties.Resources.ErrFaChargeChargenRegelMaToFM);

            // All three checks run even after one fails, so a call can add up to three entries;
            // the result is true only when Errors is empty, including entries from earlier calls.
            return Errors.Count == 0;
        }

        /// <summary>
        /// Ignore Gedrucktkennzeichen.
        /// </summary>
        public void SetIgnoreGedrucktKennzeichen(bool ignoreGedrucktKennzeichen)
        {
            IgnoreGedrucktKennzeichen = ignoreGedrucktKennzeichen;
        }

        /// <summary>
        /// Generate Charge & Mhd
        /// </summary>
        public ChargeItem GenerateChargeMhd()
        {
            // Defaults: an empty batch, DateTime.MinValue as expiry, an empty external batch, and
            // the order is saved.
            return GenerateChargeMhd("", DateTime.MinValue, "", true);
        }

        /// <summary>
        /// Generate Charge & Mhd
        /// </summary>
        public ChargeItem GenerateChargeMhd(string charge, DateTime verfallsdatum, string chargeExtern, bool saveFA)
        {
            // Any exception is logged and rethrown; steps already done, such as saving the order,
            // are not undone here.
            try
            {
                ArtikelItem artikelItem = ArtikelData.Get(
                    Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(),
                    Mandant.Id,
                    FaBeleg.Artikelnummer, true);

                // Create receives the passed batch and expiry as starting values, together with
                // the order's BelID; the generator factory below decides the final batch.
                ChargeItem chargeItem = belnetor.RENROZO.Chargen.ChargeData.Create(
                    Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(),
                    Mandant.Id,
                    FaBeleg.Artikelnummer,
                    FaBeleg.AuspraegungIDValue,
                    charge,
                    verfallsdatum,
                    null,
                    FaBeleg.BelID);

                // Release status is initialised from the article and the new item before the
                // generator runs.
                FreigabeFunctions.InitFreigabeStatus(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelItem, chargeItem);

                chargeItem.ChargeExtern = chargeExtern;
                chargeItem.FaBelId = FaBeleg.BelID;
                chargeItem.MaschinenNr = ChargeDataFunctions.GetFertigungsauftragMaschinenNr(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, FaBeleg.BelID);
                // Kostenstelle and Kostentraeger come from the order when they are non-blank and
                // otherwise from the article; for example, an empty KostenstelleValue with article
                // Kostenstelle "4711" gives "4711".
                chargeItem.Kostenstelle = !string.IsNullOrWhiteSpace(FaBeleg.KostenstelleValue) ? FaBeleg.KostenstelleValue : artikelItem.Kostenstelle;
                chargeItem.Kostentraeger = !string.IsNullOrWhiteSpace(FaBeleg.KostentraegerValue) ? FaBeleg.KostentraegerValue : artikelItem.Kostentraeger;

                // The factory may return a different item, so the variable is reassigned and all
                // later steps use the returned values.
                chargeItem = ChargeGeneratorsFactory.GenerateCharge(Mandant, artikelItem, chargeItem);

                // A blank generated batch returns null before the order's user fields are touched,
                // so nothing is written, saved or inserted.
                if (string.IsNullOrWhiteSpace(chargeItem.Charge))
                    return null;

                ((EntityItem)FaBeleg).UserDefinedFields["USER_ChargePalVorlage"].Value = chargeItem.Charge;

                // Only a date that DateTimeHelper accepts as valid is copied; otherwise
                // USER_FALetztesMHD keeps its previous value.
                if (DateTimeHelper.IsValidDate(chargeItem.Verfallsdatum))
                    ((EntityItem)FaBeleg).UserDefinedFields["USER_FALetztesMHD"].Value = chargeItem.Verfallsdatum;

                // With saveFA false, the user fields change only in memory, and the caller must
                // save the order.
                if (saveFA)
                    ((EntityItem)FaBeleg).Save(Renlarex.OfficeLine.Data.Entities.EntitySaveOptions.IgnoreNullableUserDefinedFieldsNovalid);

                // The batch row is inserted only when no row with the same article, AuspraegungId
                // and batch exists, so generating an existing number again inserts no duplicate.
                if (!belnetor.Shared.Data.ChargeData.ChargeExists(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, chargeItem.Artikel, chargeItem.AuspraegungId, chargeItem.Charge))
                    belnetor.Shared.Data.ChargeData.Insert(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), new List<ChargeItem>() { chargeItem });

                return chargeItem;
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Generate Mhd by Sollstarttermin.
        /// </summary>
        public DateTime? GenerateMhdBySollStarttermin()
        {
            // Uses the order's SollstartterminValue as the creation date handed to the Mhd
            // generator.
            return GenerateMhd(FaBeleg.SollstartterminValue);
        }

        /// <summary>
        /// Generate Mhd.
        /// </summary>
        public DateTime? GenerateMhd()
        {
            // Passes null as the creation date and leaves the date basis to MhdGeneratorsFactory.
            return GenerateMhd(default(DateTime?));
        }

        /// <summary>
        /// Generate Mhd
        /// </summary>
        public DateTime? GenerateMhd(DateTime? erstellDatum)
        {
            // Reads the order's article again on every call and delegates to MhdGeneratorsFactory
            // with the order's AuspraegungIDValue; exceptions are rethrown without logging.
            try
            {
                ArtikelItem artikelItem = ArtikelData.Get(
                Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, FaBeleg.Artikelnummer, true);

                return MhdGeneratorsFactory.GenerateMhd(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), artikelItem, FaBeleg.AuspraegungIDValue, erstellDatum);
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        #region Charge Save to Fertigungsauftrag

        /// <summary>
        /// Save charge to fertigungsauftrag.
        /// </summary>
        public void SaveChargeToFertigungsauftrag(Rueckmeldung rm)
        {
            // The mandant setting is converted to Int16 and cast to ChargennummerSaveToFaBeleg;
            // Niemals turns the whole method off.
            ChargennummerSaveToFaBeleg chargennummerSaveToFaBeleg = (ChargennummerSaveToFaBeleg)ConversionHelper.ToInt16(Mandant.PropertyManager.GetValue(250203894));

            if (chargennummerSaveToFaBeleg == ChargennummerSaveToFaBeleg.Niemals)
                return;

            // StartAndRueck passes both guards; feedback types other than Start and Freigabe are
            // rejected by the article rule check below.
            if (chargennummerSaveToFaBeleg == ChargennummerSaveToFaBeleg.Start &&
                rm.RueckmeldungTyp != (short)PpsRueckmeldungTyp.Start)
                return;

            // Rueck accepts only Freigabe feedback.
            if (chargennummerSaveToFaBeleg == ChargennummerSaveToFaBeleg.Rueck &&
                 rm.RueckmeldungTyp != (short)PpsRueckmeldungTyp.Freigabe)
                return;

            if (!ValidateArtikelChargenRegel(rm))
                return;

            // Null collections on the feedback and on each storage entry are replaced in place
            // with empty ones, so the caller's Rueckmeldung keeps these instances after the call.
            if (rm.Lagerplaetze == null)
                rm.Lagerplaetze = new LagerPositionCollection();

            rm.Lagerplaetze.ForEach(l =>
            {
                if (l.ChargenCollection == null)
                    l.ChargenCollection = new ChargenEintragCollection();

                if (l.SeriennummernEintraege == null)
                    l.SeriennummernEintraege = new SeriennummernEintragCollection();
            });

            IEnumerable<ChargenEintrag> chargen = rm.Lagerplaetze.SelectMany(c => c.ChargenCollection);

            if (!chargen.Any())
                return;

            // The first entry with a non-blank batch is used; if every entry is blank,
            // nothing is written.
            ChargenEintrag chargenEintrag = chargen.FirstOrDefault(c => !string.IsNullOrWhiteSpace(c.Charge));

            if (chargenEintrag == null)
                return;

            // Only the order's BelID and the batch string are passed on; PpsData does the actual
            // write.
            Data.PpsData.SaveChargeToFertigungsauftrag(Mandant, FaBeleg.BelID, chargenEintrag.Charge);
        }

        /// <summary>
        /// A null article gives false; otherwise the result is true unless USER_ChargennummerRegel
        /// converts to 3, so rule 1 gives true and rule 3 gives false.
        /// </summary>
        public bool ValidateArtikelChargenRegel(ArtikelItem artItem)
        {
            if (artItem == null)
                return false;

            return ConversionHelper.ToInt32(artItem.UserDefinedFields["USER_ChargennummerRegel"].Value) != 3;
        }

        /// <summary>
        /// Start feedback is checked against the feedback's own article and Freigabe feedback
        /// against the order's article; any other type returns false, which ends
        /// SaveChargeToFertigungsauftrag.
        /// </summary>
        private bool ValidateArtikelChargenRegel(Rueckmeldung rueckmeldung)
        {
            if (rueckmeldung.RueckmeldungTyp == (short)PpsRueckmeldungTyp.Start)
            {
                return ValidateArtikelChargenRegel(rueckmeldung.ArtikelItem(Mandant));
            }

            if (rueckmeldung.RueckmeldungTyp == (short)PpsRueckmeldungTyp.Freigabe)
            {
                return ValidateArtikelChargenRegel(ArtikelItemFA);
            }

            return false;
        }

        #endregion
    }
}
