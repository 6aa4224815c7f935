/*
 * Helpers for documents around delivery dates and availability. They decide whether a document
 * type shows a fixed date, push the header delivery date onto positions with an availability
 * recheck and a production-order update, and read and write flags in the Garritix property bags.
 * They also find positions by their $uuid bag value and evaluate account, article and
 * resource-header flags. Flags are written as -1 or 0 and read back as nonzero, so each getter and
 * setter pair must use the same key.
 */
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using System;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Beleg = Renlarex.OfficeLine.Wawi.BelegEngine.Beleg;
using BelegPosition = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers
{
    public static class BelegHelper
    {
        /// <summary>
        /// Returns true for mode Immer. For Kundenbezogen it returns the flag of this client's
        /// customer account. Any other mode value gives false.
        /// </summary>
        public static bool BelegartMitFixtermin(Mandant man, string kennzeichen, string a0Konto)
        {
            var sql = "SELECT ISNULL(USER_VerfuegbarkeitAnzeigeFixtermin, 0) FROM KHKVKBelegarten WITH (NOLOCK) WHERE Kennzeichen = @Kennzeichen";
            // ISNULL turns a NULL column into 0, and the int is narrowed to Int16 before the enum
            // cast.
            var enAnzFixtermin = (Enums.FixterminAbfrageModus)(Int16)man.MainDevice.QueryFirstOrDefault<int>(sql, new { Kennzeichen = kennzeichen });
            switch (enAnzFixtermin)
            {
                case Enums.FixterminAbfrageModus.Immer:
                    return true;
                case Enums.FixterminAbfrageModus.Kundenbezogen:
                    // The account row is keyed by client id and account number, and a NULL flag
                    // reads as false.
                    sql = "SELECT ISNULL(USER_MitVerfuegbarkeitAnzeigeFixtermin, 0) FROM ELBELORKontokorrent WITH (NOLOCK) WHERE Mandant = @Mandant AND Kto = @Kto";
                    // ReSharper disable once RedundantCast
                    return man.MainDevice.QueryFirstOrDefault<bool>(sql, new { Mandant = (Int16)man.Id, Kto = a0Konto });
            }
            return false;
        }

        /// <summary>
        /// Copies the header delivery date onto each eligible position whose date differs. It
        /// rechecks availability where a real manager exists and updates the linked production
        /// orders, adding both kinds of errors to the document. It does nothing when the header
        /// date is invalid or there are no positions.
        /// </summary>
        public static void LieferterminUebernehmen(Mandant man, Beleg beleg)
        {
            // check if liefertermin gesetzt
            if (!beleg.Liefertermin.IsValidDate() || !beleg.Positionen.Any())
                return;

            // Obtained once in position-entry check mode and reused for every position.
            var verfuegbarkeitManager = beleg.GetVerfuegbarkeitManager(man, 0, false, Enums.BelegCheckMode.PosEingabe);

            // VKProjekt 1 and 2 are kept and anything else becomes -1, so production-order
            // positions qualify below only for those two values.
            var erpOrderVk = (beleg.Belegart.VKProjekt == 1 || beleg.Belegart.VKProjekt == 2) ? beleg.Belegart.VKProjekt : (Int16)(-1);
            // True only for purchasing documents whose type feeds the ordered statistic with
            // effect 1 and none of the invoiced, delivered or returned ones; only then are
            // positions with a delivery advice skipped.
            var checkGba = beleg.Erfassungsart == Erfassungsart.Einkauf
                && beleg.Belegart.GleichgewichtsStatistikBestellt
                && beleg.Belegart.GleichgewichtsStatistikBestelltWirkung == 1
                && !beleg.Belegart.GleichgewichtsStatistikBerechnet
                && !beleg.Belegart.GleichgewichtsStatistikGeliefert
                && !beleg.Belegart.GleichgewichtsStatistikRetour;

            foreach (BelegPosition pos in beleg.Positionen)
            {
                // nur bei Artikel, VK-Fertigung, VK-Projekt
                if (pos.Positionstyp != Positionstyp.Artikel
                    && pos.Positionstyp != Positionstyp.StueckVertreter
                    && pos.Positionstyp != Positionstyp.StrukturArtikelVertreter
                    && !((pos.Positionstyp == Positionstyp.FertigungsauftragStufe1
                         || pos.Positionstyp == Positionstyp.FertigungsauftragStufe2)
                        && erpOrderVk > 0))
                    continue;

                // Positions already on the header date get neither a recheck nor a
                // production-order update.
                if (pos.Liefertermin == beleg.Liefertermin)
                    continue;

                // This amounts to !checkGba || !pos.EKHatLieferavis, so a position is skipped only
                // when checkGba holds and it has a delivery advice.
                var isNotEkPosWithLieferavis = !checkGba || (checkGba && !pos.EKHatLieferavis);
                if (!isNotEkPosWithLieferavis)
                    continue;

                // Kept so the recheck can tell whether the date moved earlier.
                var oldLiefertermin = pos.Liefertermin;
                // update liefertermin
                pos.SetLiefertermin(beleg.Liefertermin);

                // check Bestand in future
                if (verfuegbarkeitManager != null && verfuegbarkeitManager.GetType() != typeof(AbfVerfuegbarkeitManagerManagerDummy))
                {
                    // The dummy manager type is excluded, and a fresh availability UI is built for
                    // each changed position.
                    var ui = new UI.VerfuegbarkeitUi(man, pos, false);
                    // need a refresh
                    ui.SetLiefertermin(pos);
                    // if new Liefertermin earlier copy Errors
                    if (oldLiefertermin > beleg.Liefertermin)
                    {
                        // Validation runs only when the old date is later than the new one. Moving
                        // from the 20th to the 10th validates the quantity, but moving from the
                        // 10th to the 20th does not.
                        ui.ValidateVerfuegbarkeitBestandMenge(pos);
                        if (ui.Errors.Any())
                            ui.Errors.ForEach(a => beleg.Errors.Add(a));
                    }
                }

                // update related FA
                var errors = new ApplicationStateInfo();
                // Runs for every changed position, whether or not the availability check ran.
                Renlarex.OfficeLine.Pps.Fertigungsauftrag.Tools.FaUpdateFromVKBeleg(man, beleg, pos, FaUpdateartFromVKBeleg.FertigungsterminAuftraggeber, ref errors);
                errors.ForEach(a => beleg.Errors.Add(a));
            }
        }

        /// <summary>
        /// The flag is stored as Int16 in the document GARRITIX properties; an absent parameter reads as
        /// false, any nonzero value as true.
        /// </summary>
        public static bool GetBelegChangeLieferterminToLastPos(this Beleg beleg)
        {
            return beleg.GarritixProperties.ExistParameter("abaChangePosToLastTermin")
                && beleg.GarritixProperties.ShortValues["abaChangePosToLastTermin"] != 0;
        }

        public static void SetBelegChangeLieferterminToLastPos(this Beleg beleg, bool flag)
        {
            // True is written as -1 and false as 0.
            beleg.GarritixProperties.ShortValues["abaChangePosToLastTermin"] = (Int16)(flag ? -1 : 0);
        }

        /// <summary>The availability dialog's validate flag of the document, stored like ChangePosToLastTermin (128).</summary>
        public static bool GetBelegMenuValidateLieferterminFlag(this Beleg beleg)
        {
            return beleg.GarritixProperties.ExistParameter(Constants.GarritixProperties.Beleg.MenuValidateLieferterminFlag)
                && beleg.GarritixProperties.ShortValues[Constants.GarritixProperties.Beleg.MenuValidateLieferterminFlag] != 0;
        }

        public static void SetBelegMenuValidateLieferterminFlag(this Beleg beleg, bool flag)
        {
            beleg.GarritixProperties.ShortValues[Constants.GarritixProperties.Beleg.MenuValidateLieferterminFlag] = (Int16)(flag ? -1 : 0);
        }

        /// <summary>The line the entry marked as selected (bag value IsSelected, see VerfuegbarkeitUi); null when none is.</summary>
        public static BelegPosition GetSelectedBelegPosition(this Beleg beleg)
        {
            return beleg.Positionen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") && p.Bag.ShortValues["IsSelected"] != 0);
        }

        /// <summary>The check mode of the document type's field USER_PruefeVerfuegbarkeitPosEingabe (128).</summary>
        public static Enums.PruefungVerfuegbarkeit GetPruefungVerfuegbarkeitFromPruefeVerfuegbarkeitPosEingabe(this Renlarex.OfficeLine.Engine.UserDefinedFieldCollection fields)
        {
            // The value is converted to Int16 and cast directly, so an undefined number gives an
            // enum value with no named member.
            return (Enums.PruefungVerfuegbarkeit)fields[Constants.UserFields.BelegartVkPruefeVerfuegbarkeitPosEingabe].Value.ToInt16();
        }

        /// <summary>
        /// Position-level flag: an absent key reads as false and any nonzero value as true; the
        /// setter below writes -1 or 0.
        /// </summary>
        public static bool GetBelegPositionFixterminGeaendert(this BelegPosition pos)
        {
            return pos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitFixterminGeaendert")
                && pos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitFixterminGeaendert"] != 0;
        }

        public static void SetBelegPositionFixterminGeaendert(this BelegPosition pos, bool flag)
        {
            pos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitFixterminGeaendert"] = (Int16)(flag ? -1 : 0);
        }

        /// <summary>
        /// Sets the position to the date part of the setup default. When no default is configured,
        /// it returns false and leaves the position untouched.
        /// </summary>
        public static bool SetBelegPositionLieferterminDefault(Mandant man, BelegPosition belegPosition)
        {
            // Liefertermin Default of Setup
            var newTermin = BasicFunctions.GetDefaultLiefertermin(man);
            if (newTermin == null)
                return false;

            // The previous date is stored in USER_LieferterminUrsprung only when it differs, so
            // reapplying the same default keeps an earlier stored origin.
            if (belegPosition.Liefertermin != newTermin.Value.Date)
                belegPosition.set_UserProperty("USER_LieferterminUrsprung", belegPosition.Liefertermin);
            belegPosition.SetLiefertermin(newTermin.Value.Date);

            return true;
        }

        /// <summary>
        /// Returns the first position whose bag $uuid equals uid under invariant case-insensitive
        /// comparison. Positions without a bag or key are skipped, and null is returned when none
        /// matches.
        /// </summary>
        public static BelegPosition GetBelegPositionByUuid(Beleg beleg, string uid)
        {
            // find belegpositionen to update
            return beleg.Positionen.FirstOrDefault(p => p.Bag != null
                                                       && p.Bag.ExistParameter("$uuid")
                                                       && string.Equals(p.Bag.StringValues["$uuid"], uid, StringComparison.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// Update des BelPosIds nach dem Write im Wawi PosVorg-Verursacher (abaVerfuegbarkeit)
        /// </summary>
        /// <param name="verursacher">BelegPositionVerursacher</param>
        /// <param name="belPosId">BelPosId</param>
        /// <param name="vorPosId">VorgangspositionsHandle</param>
        internal static void SynchBelegVerursacherPosWawi(BelegPositionVerursacher verursacher, Int32 belPosId, Int32 vorPosId)
        {
            verursacher.VerursacherHandle = belPosId;
            verursacher.ReferenzHandle = vorPosId;
        }

        /// <summary>
        /// Looks up the id of the purchasing document owning the position for this client and loads
        /// it; returns null when loading fails.
        /// </summary>
        public static Beleg GetEkBeleg(Mandant man, int belPosId)
        {
            var belId = man.MainDevice.GenericConnection.Lookup.GetInt32("BelId", "KHKEKBelegePositionen", $"Mandant = {(Int16)man.Id} AND BelPosId = {belPosId}");
            var beleg = new Beleg(man, Erfassungsart.Einkauf);
            if (beleg.Load(belId))
                return beleg;
            return null;
        }

        /// <summary>
        /// Requires the customer account's USER_FaKundenbezogen to be true. If the article also has
        /// that field, it must be true, a resource-header variant must be found and its headers
        /// must exist. An article without the field passes on the account flag alone.
        /// </summary>
        public static bool KontokorrentFaKundenbezogen(Mandant mandant, BelegPosition belegPosition)
        {
            var k = DataAccess.EntityData.GetKontokorrentItem(mandant, belegPosition.Parent.A0Konto);
            // A missing account or one without user fields counts as not customer-specific.
            if (k?.UserDefinedFields == null)
                return false;
            if (!k.UserDefinedFields.ContainsField("USER_FaKundenbezogen") || !ConversionHelper.ToBoolean(k.UserDefinedFields["USER_FaKundenbezogen"].Value))
                return false;
            // only relevant if FA is possible 
            if (belegPosition.ArtikelItem(mandant).UserDefinedFields.Contains("USER_FaKundenbezogen"))
            {
                if (!ConversionHelper.ToBoolean(belegPosition.ArtikelItem(mandant).UserDefinedFields["USER_FaKundenbezogen"].Value))
                    return false;

                // RessKopfNr of Struct or Artikel (depend on Setup)
                var ressKopfErpStruct = PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(mandant, belegPosition.Artikelnummer, belegPosition.AuspraegungsHandle, belegPosition.Parent.A0Konto);
                // An empty variant means no resource header applies, so the result is false.
                if (string.IsNullOrEmpty(ressKopfErpStruct))
                    return false;

                var ressKopf = PpsRessourcenProvider.GetRessourcenKopf(mandant, belegPosition.Artikelnummer, belegPosition.AuspraegungsHandle, ressKopfErpStruct);
                if (ressKopf == null || !ressKopf.Any())
                    return false;
                // Only the first resource header is consulted, and one without the field does not
                // veto.
                if (ressKopf.FirstOrDefault().UserDefinedFields.ContainsField("USER_FaKundenbezogen"))
                {
                    if (!ConversionHelper.ToBoolean(ressKopf.FirstOrDefault().UserDefinedFields["USER_FaKundenbezogen"].Value))
                        return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Lieferkennzeichen 3 and 9 each map to a resource message. Any other number, non-numeric
        /// text, a missing field or missing user fields give an empty string.
        /// </summary>
        public static string GetSpecialInfotext(Mandant mandant, BelegPosition belegPosition)
        {
            if (belegPosition.ArtikelItem(mandant).UserDefinedFields == null)
                return "";

            if (belegPosition.ArtikelItem(mandant).UserDefinedFields.Contains("USER_Lieferkennzeichen"))
            {
                // The value passes through ToString before parsing, so both numbers and numeric
                // text are accepted.
                if (Int32.TryParse(ConversionHelper.ToString(belegPosition.ArtikelItem(mandant).UserDefinedFields["USER_Lieferkennzeichen"].Value), out int item))
                {
                    switch (item)
                    {
                        case 3:
                            return Properties.Resources.ErrPrimaveraArtikelNichtLieferbarNichtImProgramm;

                        case 9:
                            return Properties.Resources.ErrPrimaveraArtikelNichtImProgramm;
                    }
                }
            }
            return "";
        }
    }
}
