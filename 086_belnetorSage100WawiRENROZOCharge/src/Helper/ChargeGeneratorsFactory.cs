/*
 * Provides wrappers around belnetor.RENROZO.Chargen.ChargeGeneratorsFactory that first run the
 * Chargengenerator license check and then pass on the Mandant's current connection and
 * transaction. GetChargeGenerated also creates a batch record from a template, sets its release
 * status and its data, generates the batch and sets the status again on the result.
 */
using belnetor.RENROZO.Chargen;
using ChargeData = belnetor.RENROZO.Chargen.ChargeData;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Helper;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
    public static class ChargeGeneratorsFactory
    {
        public static belnetor.RENROZO.Chargen.ChargeItem GenerateCharge(Mandant mandant, ArtikelItem artikel, belnetor.RENROZO.Chargen.ChargeItem charge, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            // LizValid throws when the license check fails, so the generator is reached only with
            // a valid license.
            if (!LizValid(mandant)) return null;

            return belnetor.RENROZO.Chargen.ChargeGeneratorsFactory.GenerateCharge(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), artikel, charge, cacheChargenGenerated);
        }

        public static belnetor.RENROZO.Chargen.ChargeItem GenerateCharge(Mandant mandant, ArtikelItem artikel, belnetor.RENROZO.Chargen.ChargeItem charge)
        {
            if (!LizValid(mandant)) return null;

            // An empty cache list is passed, so this overload does not share generated batches
            // with other calls.
            return belnetor.RENROZO.Chargen.ChargeGeneratorsFactory.GenerateCharge(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), artikel, charge, new List<belnetor.Shared.Data.ChargeItem>());
        }

        public static belnetor.RENROZO.Chargen.ChargeItem GenerateCharge(Mandant mandant, ArtikelItem artikel, Int32 auspraegungId)
        {
            if (!LizValid(mandant)) return null;

            return belnetor.RENROZO.Chargen.ChargeGeneratorsFactory.GenerateCharge(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), artikel, auspraegungId);
        }

        /// <summary>
        /// Not guarded by LizValid, unlike the GenerateCharge overloads. A missing article throws,
        /// and an article without batch requirement gives null.
        /// </summary>
        public static belnetor.RENROZO.Chargen.ChargeItem GetChargeGenerated(Mandant mandant, ArtikelItem artikelItem, Int32 auspraegungId, string charge, belnetor.RENROZO.Chargen.ChargeItem chargeItemTemplate, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            if (artikelItem == null) throw new OfficeLineException("Artikeldatensatz konnte nicht ermittelt werden.");

            // A missing Chargenpflicht counts as 0, so such articles get no batch.
            if (artikelItem.Chargenpflicht.GetValueOrDefault() == 0) return null;

            // The expiry date is read through the base ChargeItem type. A missing creation date
            // becomes DateTime.MinValue and is then raised to today below.
            belnetor.RENROZO.Chargen.ChargeItem ci = ChargeData.Create(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(),
                mandant.Id, artikelItem.Artikelnummer, auspraegungId, charge
                                          , ((belnetor.Shared.Data.ChargeItem)chargeItemTemplate).Verfallsdatum, chargeItemTemplate.ErstelltDatum.GetValueOrDefault().Date
                                          , chargeItemTemplate.FaBelId);

            //neue Chargendatensatz muss immer mit dem Status Gesperrt initialisiert werden (#1118)
            FreigabeFunctions.InitFreigabeStatus(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, artikelItem, ci);

            // These values are set again on the created item after the status is set, so the
            // generator receives the template's FaBelId and machine number.
            ci.FaBelId = chargeItemTemplate.FaBelId; //Die FabelId muss gesetzt werden
            ci.MaschinenNr = chargeItemTemplate.MaschinenNr;

            // The creation date is never before today: a template date of yesterday becomes today,
            // while a later date is kept.
            if (ci.ErstelltDatum.GetValueOrDefault().Date < DateTime.Now.Date)
                ci.ErstelltDatum = DateTime.Now.Date;

            // Generation goes through the shared cache list, so batches already generated in this
            // run can be taken into account by the generator.
            belnetor.RENROZO.Chargen.ChargeItem ciGenerated = belnetor.RENROZO.Chargen.ChargeGeneratorsFactory.GenerateCharge(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), artikelItem, ci, cacheChargenGenerated);

            // The status is set again on the generated item, because the generator returns its own
            // item.
            FreigabeFunctions.InitFreigabeStatus(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, artikelItem, ciGenerated);

            return ciGenerated;
        }

        /// <summary>
        /// Either returns true or throws OfficeLineException 25020 with the license state summary
        /// as its message; it never returns false.
        /// </summary>
        private static bool LizValid(Mandant mandant)
        {
            ApplicationStateInfo appState = new ApplicationStateInfo();
            if (!LicenseProvider.LizenzPruefung(mandant, ConstantsRvb.Lizenzierung.SecurityApps.Chargengenerator, true, appState))
                throw new OfficeLineException(25020, appState.GetDescriptionSummary());

            return true;
        }
    }

}
