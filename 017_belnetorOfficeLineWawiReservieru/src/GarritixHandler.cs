/*
 * Routes a GARRITIX callback by list name to one of two pre-save checks for a mobile-scanner
 * document, ABF or PPS. Each check collects the referenced document ids from the scanner
 * positions, runs the helper's reservation step, validates the target batches and splits them only
 * when validation passes. List names matching neither definition pass unchecked.
 */
using System.Linq;
using belnetor.OfficeLine.Wawi.MDE;
using Renlarex.OfficeLine.Shared.Customizing;
using belnetor.OfficeLine.Wawi.Reservierungen.Mde.Helpers;

namespace belnetor.OfficeLine.Wawi.Reservierungen.Mde
{
    /// <summary>
    /// Sage 100 GARRITIX callback for the release of mobile-scanner documents; return value and Cancel
    /// flag always agree for the two handled lists.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        #region Methoden

        /// <summary>
        /// Zentrale Eintrittsroutine für Enterprise (GARRITIX)
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            // Both sides are upper-cased, so the list-name match ignores case.
            string listnameUpper = context.Listname.ToUpper();

            if (listnameUpper == MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.GarritixLiefConvABF).ToUpper())
            {
                var abfContext = context as GarritixContextMdeBelegConverterAbf;
                abfContext.Cancel = !MdeFreigabeAbfBeforeSave(abfContext);
                return !abfContext.Cancel;
            }

            if (listnameUpper == MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.GarritixLiefConvPPS).ToUpper())
            {
                var ppsContext = context as GarritixContextMdeBelegConverterPps;
                ppsContext.Cancel = !MdeFreigabePpsBeforeSave(ppsContext);
                return !ppsContext.Cancel;
            }

            // default ( ==> keine List ID gefunden)
            return true;
        }

        /// <summary>
        /// Zentrale Prüfungsroutine für MDE Freigabe
        /// </summary>
        /// <param name="context">context mit Defaultbelegdaten</param>
        /// <returns>false, wenn eine fehlerhaft ist, true wenn alle OK</returns>
        private static bool MdeFreigabeAbfBeforeSave(GarritixContextMdeBelegConverterAbf context)
        {
            // A cancel set earlier by another step wins: the method returns false without building
            // a helper.
            if (context.Cancel) return false;

            var helper = new MdeFreigabeHelper(context.Mandant, context.MdeBeleg);

            // Only entries of type Position contribute, and their reference ids are flattened
            // without de-duplication, e.g. one position referencing ids 5 and 7 plus another
            // referencing 5 yields [5, 7, 5].
            var relatedBelege = helper.GetAbfBelege(context.MdeBeleg.MdePositionenAll
                .Where(p=>p.lPosType == MdeEnum.aoMdePositionsTypen.Position)
                .SelectMany(p=>p.MdePosReferenzen)
                .Select(b => b.ReferenzBelId)
                .ToList(), context.MdeBeleg.ReferenzTyp);

            // Scan-Freigabe: Reservierung schon erfasst
            if (!helper.AddReservierungenAbf(relatedBelege))
            {
                // The ABF check aborts here when the reservation step fails, setting Cancel to
                // match the false return.
                context.Cancel = true;
                return false;
            }
            
            // The assignment stores the negated validation result in Cancel: valid batches give
            // Cancel = false and the split runs, while invalid ones leave Cancel = true and return
            // false.
            if (!(context.Cancel = !helper.ValidateSollChargen(relatedBelege)))
            {
                helper.SplitSollChargen();
            }
            else
            {
                return false;
            }

            return true;
        }

        private static bool MdeFreigabePpsBeforeSave(GarritixContextMdeBelegConverterPps context)
        {
            if (context.Cancel) return false;

            var helper = new MdeFreigabeHelper(context.Mandant, context.MdeBeleg);

            // This follows the ABF flow, except that no reference type is passed and the
            // reservation result below does not stop the release.
            var relatedBelege = helper.GetPpsBelege(context.MdeBeleg.MdePositionenAll
                .Where(p => p.lPosType == MdeEnum.aoMdePositionsTypen.Position)
                .SelectMany(p => p.MdePosReferenzen)
                .Select(b => b.ReferenzBelId)
                .ToList());

            // Scan-Freigabe: Reservierung schon erfasst
            helper.AddReservierungenPps(relatedBelege);

            // As in the ABF check, batches are split only after they validate.
            if(!(context.Cancel = !helper.ValidateSollChargen(relatedBelege)))
            {
                helper.SplitSollChargen();
            }
            else
            {
                return false;
            }

            return true;
        }
        #endregion

    }
}
