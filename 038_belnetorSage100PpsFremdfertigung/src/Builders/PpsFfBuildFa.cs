/*
 * Creates or updates one production order for each type-1 position of an ordering document that
 * has a PPS variant. During Prepare, PrepareFaBeleg builds the order and stores it in the
 * position's properties under "belnetorFremdfertigungPpsAuftrag". During Execute, inside the base
 * transaction, SaveFaBeleg fetches the order for each position, schedules it, saves it, loads it,
 * saves it again and then links it back to the position. Both quantity links are kept in step. The
 * order records the ordering position as its cause, and the position records the order's first
 * "FF" position. Errors collected on the builder are copied to the document after each phase.
 */
using System;
using System.Linq;
using System.Collections.Generic;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data.Core;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;

using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;

using FA = Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Pps;
namespace belnetor.Sage100.Pps.Fremdfertigung.Builders
{
    /// <summary>
    /// An exception from SaveFaBeleg rolls back every save of the run through the base transaction.
    /// A Save that returns false only records errors, and the commit still happens.
    /// </summary>
    public class PpsFfBuildFa
        : PpsFfBuildBase
    {
        protected override void Preparing()
        {
            // A document that fails ValidatePrepare is skipped as a whole. Only Validate and the
            // licence check can leave a reason behind.
            if (!ValidatePrepare())
                return;

            foreach (BelegPosition belPos in Beleg.Positionen.Where(p => p.Positionstyp == (Renlarex.OfficeLine.Wawi.Tools.Positionstyp)1))
                PrepareFaBeleg(belPos);

            // Copies the builder errors to the document, so they are shown on it as well.
            if (Errors.NumberOfErrors > 0)
                Errors.CopyTo(Beleg.Errors);
        }

        protected override void Executing()
        {
            if (Errors.NumberOfErrors > 0)
                return;

            base.Executing();

            // Positions are saved one after another. When one save fails, its errors are recorded
            // and the loop goes on with the next position.
            foreach (BelegPosition belPos in Beleg.Positionen.Where(p => p.Positionstyp == (Renlarex.OfficeLine.Wawi.Tools.Positionstyp)1))
                SaveFaBeleg(belPos, true);

            if (Errors.NumberOfErrors > 0)
                Errors.CopyTo(Beleg.Errors);
        }

        protected override void Printing()
        {
        }

        /// <summary>
        /// Checks run from cheapest to costliest: entry type 4100, then the document code, then
        /// Validate, then the licence check.
        /// </summary>
        private bool ValidatePrepare()
        {
            if ((int)Beleg.Erfassungsart != 4100)
                return false;

            // The document code must appear, case-insensitively, in the configured list of
            // ordering codes. An empty or missing document code matches no list.
            if (string.IsNullOrWhiteSpace(Beleg.Kennzeichen))
                return false;
            // For example, a property value of "AB;XY" becomes "AB XY" and splits into "AB" and
            // "XY". A document code of " xy " is trimmed and matches "XY" when case is ignored.
            if (!new string((BelegKennzeichenBestellend ?? string.Empty).Select(c => char.IsLetterOrDigit(c) ? c : ' ').ToArray())
                    .Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)
                    .Any(k => string.Equals(k, Beleg.Kennzeichen.Trim(), StringComparison.OrdinalIgnoreCase)))
                return false;

            if (!Validate())
                return false;

            if (!LicenseValid())
                return false;

            return true;
        }

        /// <summary>
        /// The variant cached by Initialize is used when present. Otherwise it is looked up here
        /// with Beleg.A0Konto, while Initialize uses the position's parent account.
        /// </summary>
        private void PrepareFaBeleg(BelegPosition belPos)
        {
            string variantePps = string.Empty;
            if (belPos.GARRITIXProperties.ExistParameter("abaPpsVarianteFf"))
                variantePps = belPos.GARRITIXProperties.StringValues["abaPpsVarianteFf"];
            else
                variantePps = PpsRessourcenProvider.GetPpsVarianteFf(Mandant, belPos.Artikelnummer, belPos.AuspraegungsHandle, Beleg.A0Konto, null);

            // Positions without a variant get no production-order entry in their properties.
            if (string.IsNullOrWhiteSpace(variantePps))
                return;

            MengenCalculator artCalk = new MengenCalculator(ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, belPos.Artikelnummer, true));

            // An existing order for the position is updated, and otherwise a new one is built.
            // GetNewFaBeleg can return null, and that null is stored in the property as it is.
            FA.Beleg faBeleg = Tools.GetFaBeleg(Mandant, belPos);
            belPos.GARRITIXProperties.ObjectValues["belnetorFremdfertigungPpsAuftrag"] = faBeleg == null
                ? GetNewFaBeleg(belPos, artCalk, variantePps)
                : UpdateFaBeleg(faBeleg.BelegHandle, belPos, artCalk);
        }

        /// <summary>
        /// Does nothing for positions that have no order. Each Save failure copies the order's
        /// errors and returns, so the long text, cause link and dispo update are skipped for that
        /// position.
        /// </summary>
        private void SaveFaBeleg(BelegPosition belPos, bool einlasten)
        {
            FA.Beleg faBeleg = Tools.GetFaBeleg(Mandant, belPos);
            if (faBeleg == null)
                return;

            // The order's target end date is set to the position's delivery date, and Recalc runs
            // before Terminieren, so scheduling works with recalculated data.
            faBeleg.TerminierungsArt = 0;
            faBeleg.SollEndtermin = belPos.Liefertermin;

            faBeleg.Recalc();
            faBeleg.Terminieren();

            if (!faBeleg.Save())
            {
                faBeleg.Errors.CopyTo(Errors);
                return;
            }

            // Loading happens only after the first save succeeds, and the second save stores the
            // loaded state.
            if (einlasten)
                faBeleg.Einlasten();

            if (!faBeleg.Save())
            {
                faBeleg.Errors.CopyTo(Errors);
                return;
            }

            // Reached only when both saves succeed. The long text is overwritten, not appended to.
            belPos.Langtext = string.Format("Fertigungsauftrag: {0}", faBeleg.BelegHandle);
            AddVerursacherEk(faBeleg, belPos);
            Tools.UpdateDispo(Mandant, faBeleg, Beleg.A0Konto);
        }

        /// <summary>
        /// Finds the cause entry for this order by order handle and type Fertigung, or adds one
        /// pointing to the order's first position of resource type "FF". Then it aligns the base
        /// quantity.
        /// </summary>
        private void AddVerursacherEk(Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg faBeleg, BelegPosition belPos)
        {
            if (belPos.VerursacherCollection == null)
                belPos.VerursacherCollection = new BelegPositionVerursacherCollection();

            var faPos = faBeleg.Positionen.FirstOrDefault(p => p.RessourceTyp == "FF");

            BelegPositionVerursacher verursacher = belPos.VerursacherCollection.FirstOrDefault(v => v.ReferenzHandle == faBeleg.BelegHandle && v.VerursacherTyp == Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.Fertigung);
            if (verursacher == null)
            {
                verursacher = new BelegPositionVerursacher
                {
                    VerursacherTyp = Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.Fertigung,
                    VerursacherHandle = faPos.BelegPositionsHandle,
                    VerursacherSubHandle = 0,
                    ReferenzHandle = faBeleg.BelegHandle,
                    ReferenzSubHandle = 0
                };
                belPos.VerursacherCollection.Add(verursacher);
            }

            // Adding the difference always leaves the entry's MengeBasis equal to the position's
            // base quantity. For example, 5 on the entry and 8 on the position give a difference
            // of 3 and end at 8.
            decimal differenzMengeBasis = (belPos.MengeBasis - verursacher.MengeBasis);
            verursacher.MengeBasis += differenzMengeBasis;
        }

        /// <summary>
        /// Keeps one cause entry on the order for this ordering position. MengeBasis is set to the
        /// position's base quantity, and Menge is moved by the same change converted through the
        /// article's quantity calculator.
        /// </summary>
        private void AddVerursacherPps(FA.Beleg faBeleg, BelegPosition belPos, MengenCalculator artCalk)
        {
            if (faBeleg.VerursacherCollection == null)
                faBeleg.VerursacherCollection = new FA.BelegVerursacherCollection();

            FA.BelegVerursacher verursacher = faBeleg.VerursacherCollection.FirstOrDefault(v => v.VerursacherHandle == belPos.Handle && v.VerursacherTyp == Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.Bestellposition);
            if (verursacher == null)
            {
                // A document or position that is not yet saved has a handle of 0, so the "New"
                // handles are used for it instead.
                verursacher = new FA.BelegVerursacher
                {
                    VerursacherTyp = Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.Bestellposition,
                    VerursacherHandle = belPos.Handle == 0 ? belPos.HandleNew : belPos.Handle,
                    VerursacherSubHandle = belPos.Parent.Handle == 0 ? belPos.Parent.HandleNew : belPos.Parent.Handle,
                    ReferenzHandle = belPos.VorgangspositionsHandle == 0 ? belPos.VorgangspositionsHandleNew : belPos.VorgangspositionsHandle,
                    ReferenzSubHandle = belPos.Parent.VorgangsHandle == 0 ? belPos.Parent.VorgangsHandleNew : belPos.Parent.VorgangsHandle
                };
                faBeleg.VerursacherCollection.Add(verursacher);
            }

            // For example, an entry at 4 and a position now at 10 give a difference of 6.
            // MengeBasis becomes 10, and Menge grows by the converted value of 6, so Menge follows
            // the changes rather than being set again.
            decimal differenzMengeBasis = (belPos.MengeBasis - verursacher.MengeBasis);

            verursacher.MengeBasis += differenzMengeBasis;
            verursacher.Menge += artCalk.GetMenge(differenzMengeBasis, ArtikelMengenart.Basismenge, false);
        }

        /// <summary>
        /// The order header takes the first storage place on the position that has a handle above
        /// 0. Every order position then takes the storage place whose warehouse code equals the
        /// supplier account, if one is found.
        /// </summary>
        private void InitLagerplatz(FA.Beleg faBeleg, BelegPosition belPos)
        {
            //Lagerplatz im BP abrufen
            LagerPosition lagerPlz = belPos.Lagerplatz.FirstOrDefault(x => x.PlatzHandle > 0);
            if (lagerPlz != null)
                faBeleg.PlatzHandle = lagerPlz.PlatzHandle;

            // Filters on the parent document's supplier account, the current mandant and all three
            // dimensions set to 0.
            QueryParameterList lagerQp = new QueryParameterList();
            lagerQp.AddClauseParameter(new ClauseParameter { FieldName = "Lagerkennung", ComparisonType = ClauseParameterComparisonType.Equal, Value = belPos.Parent.A0Konto });
            lagerQp.AddClauseParameter(new ClauseParameter { FieldName = "Mandant", ComparisonType = ClauseParameterComparisonType.Equal, Value = Mandant.Id });
            lagerQp.AddClauseParameter(new ClauseParameter { FieldName = "Dimension1", ComparisonType = ClauseParameterComparisonType.Equal, Value = 0 });
            lagerQp.AddClauseParameter(new ClauseParameter { FieldName = "Dimension2", ComparisonType = ClauseParameterComparisonType.Equal, Value = 0 });
            lagerQp.AddClauseParameter(new ClauseParameter { FieldName = "Dimension3", ComparisonType = ClauseParameterComparisonType.Equal, Value = 0 });

            Renlarex.OfficeLine.Data.Entities.Main.LagerplaetzeItem lp = Mandant.MainDevice.Entities.Lagerplaetze.GetItem(lagerQp);
            if (lp != null)
                faBeleg.Positionen.ForEach(x => x.PlatzHandle = lp.PlatzID);
        }

        /// <summary>
        /// Returns null when the article is missing or is not a production article, so no order is
        /// built for it. Otherwise it sets the manufacturing type, sets the target and production
        /// quantity from the position's base quantity, and links the cause.
        /// </summary>
        private FA.Beleg GetNewFaBeleg(BelegPosition belPos, MengenCalculator artCalk, string variantePps)
        {
            ArtikelItem artikel = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, belPos.Artikelnummer, true);
            if (artikel == null || !artikel.IstFertigungsartikel)
                return null;

            FA.Beleg faBeleg = FertigungsAuftragProvider.Create(Mandant, belPos.Artikelnummer, belPos.AuspraegungsHandle, variantePps, false);
            faBeleg.Fertigungsart = "EF";
            // For example, a position base quantity of 12 is converted by the calculator from base
            // quantity, and the result becomes both Sollmenge and Fertigungsmenge.
            faBeleg.Sollmenge = artCalk.GetMenge(belPos.MengeBasis, ArtikelMengenart.Basismenge, false);
            faBeleg.Fertigungsmenge = faBeleg.Sollmenge;
            AddVerursacherPps(faBeleg, belPos, artCalk);

            // Runs before InitLagerplatz, whose storage-place query filters on the same supplier
            // account.
            LagerData.CreateLieferantenLager(Mandant, belPos.Parent.A0Konto, belPos.Parent.A0Matchcode);

            InitLagerplatz(faBeleg, belPos);

            return faBeleg;
        }

        /// <summary>
        /// Refuses orders that have already started. For others it undoes the loading, updates this
        /// position's cause entry and sets the quantities from all cause entries.
        /// </summary>
        private FA.Beleg UpdateFaBeleg(int faBelId, BelegPosition belPos, MengenCalculator artCalk)
        {
            FA.Beleg faBeleg = FertigungsAuftragProvider.Get(Mandant, faBelId);

            // The exception leaves PrepareFaBeleg and the Preparing loop, and base Prepare records
            // it. The remaining positions are then not prepared, and the copy to Beleg.Errors in
            // Preparing is skipped.
            if (faBeleg.IstBegonnen)
                throw new OfficeLineException(205020, Properties.Resources.warnCheckManuell);

            // Loading is undone before the quantities change. SaveFaBeleg loads the order again
            // after its first save.
            if (faBeleg.IstEingelastet)
                faBeleg.EinlastenUndo();

            AddVerursacherPps(faBeleg, belPos, artCalk);
            // The sum covers every cause entry on the order, so an order shared by several
            // ordering positions gets their total. For example, entries of 4 and 6 give 10.
            faBeleg.Sollmenge = faBeleg.VerursacherCollection.Sum(x => x.Menge);
            faBeleg.Fertigungsmenge = faBeleg.Sollmenge;

            InitLagerplatz(faBeleg, belPos);

            return faBeleg;
        }

        /// <summary>
        /// Interface calls and calls through the base type still reach PpsFfBuildBase.Dispose,
        /// because this class does not declare IDisposable again and the base method is not
        /// virtual.
        /// </summary>
        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }
    }
}
