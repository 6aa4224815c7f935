/*
 * Asks the user for batch analysis values for one document position and returns only the entries
 * that were filled in. RequestChargenAnalysen decides from the document type's mode whether to ask
 * at all. It then stamps each returned entry with the document's editor and the current time.
 * GetChargenAnalysen merges the article's analysis characteristics into the batch's existing
 * entries and shows them on a page. It waits for that page to close and filters the result by
 * value type.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Builders
{
    public class ChargenAnalysenHelper
    {
        /// <summary>
        /// Returns null when no prompt is due; any mode other than null, 0 or 2 prompts every time.
        /// </summary>
        public async Task<IEnumerable<MdeBelegPositionReferenzChAnalyse>> RequestChargenAnalysen(
            Xamarin.Forms.INavigation navigation, MdeBelegBuilderBase mdeBuilder,
            MdeBelegPosition mdePos, MdeBelegPositionReferenzCh mdeCharge, bool newCharge = false)
        {
            try
            {
                if ((mdeBuilder.MdeBelegart.ChargenAnalysenModus ?? 0) == 0) { return null; }
                // Mode 2 prompts only when the caller marks the batch as new.
                if (mdeBuilder.MdeBelegart.ChargenAnalysenModus == 2 && !newCharge) { return null; }

                var analysen = await GetChargenAnalysen(navigation, mdeBuilder, mdePos, mdeCharge);

                if (analysen != null)
                {
                    foreach (var item in analysen)
                    {
                        item.Bearbeiter = mdeBuilder.MdeBeleg.Bearbeiter;
                        item.Datum = DateTime.Now.StripMilliseconds();
                    }
                }

                return analysen;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public async Task<IEnumerable<MdeBelegPositionReferenzChAnalyse>> GetChargenAnalysen(
            Xamarin.Forms.INavigation navigation, MdeBelegBuilderBase mdeBuilder,
            MdeBelegPosition mdePos, MdeBelegPositionReferenzCh mdeCharge)
        {
            try
            {
                var artAnalysen = await new ArtikelAnalysenMerkmaleDataProvider(navigation)
                    .GetAsync(mdePos.Artikelnummer, mdePos.AuspraegungID);
                // When the batch already has a list, that same list object is extended, so the
                // batch itself gains the added entries.
                var chAnalysen = mdeCharge.Analysen ?? new List<MdeBelegPositionReferenzChAnalyse>();

                // Adds only characteristics whose MerkmalID is not yet present. For example,
                // existing IDs {1,2} and article IDs {2,3} add only ID 3, keeping the entries
                // already entered.
                chAnalysen.AddRange(artAnalysen
                    .Where(a => !chAnalysen.Select(c => c.MerkmalID).Contains(a.MerkmalID))
                    .Select(a => new MdeBelegPositionReferenzChAnalyse()
                    {
                        MerkmalID = a.MerkmalID,
                        Type = a.AnalysenMerkmaleItem.Type,
                        ToleranzAbsolutMinDate = a.ToleranzAbsolutMinDate,
                        ToleranzAbsolutMaxDate = a.ToleranzAbsolutMaxDate,
                        SollwertDate = a.SollwertDate,
                        ToleranzAbsolutMinNum = a.ToleranzAbsolutMinNum,
                        ToleranzAbsolutMaxNum = a.ToleranzAbsolutMaxNum,
                        SollwertNum = a.SollwertNum,
                        ToleranzAbsolutMinText = a.ToleranzAbsolutMinText,
                        ToleranzAbsolutMaxText = a.ToleranzAbsolutMaxText,
                        SollwertText = a.SollwertText,
                        MerkmalItem = a.AnalysenMerkmaleItem,
                    }));

                // Entries that came from the batch without a MerkmalItem take it from the
                // article's matching characteristic; without a match it stays null.
                foreach (var item in chAnalysen.Where(a => a.MerkmalItem == null))
                {
                    item.MerkmalItem = artAnalysen.FirstOrDefault(a => a.MerkmalID == item.MerkmalID)?.AnalysenMerkmaleItem;
                }

                // Joins article number and description with the separator and skips blank parts,
                // so an empty description leaves just the number.
                var title2 = string.Join(AppResources.TrennzeichenPunkt, new List<string>() {
                    mdePos.Artikelnummer, mdePos.Bezeichnung1 }
                    .Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

                var chPage = new ChargenAnalysenPage(navigation, mdeBuilder, mdePos, mdeCharge.Charge, title2, chAnalysen);

                await navigation.PushAsync(chPage);

                // Completes only when the page closes; a result that is not an entry sequence
                // becomes null through the "as" cast and ends up as an empty list.
                var mdeChargeAnalysen = await chPage.ClosedTask;

                return GetValidChargenAnalysen(mdeChargeAnalysen as IEnumerable<MdeBelegPositionReferenzChAnalyse>);
            }
            catch (Exception)
            {
                throw;
            }
        }

        private IEnumerable<MdeBelegPositionReferenzChAnalyse> GetValidChargenAnalysen(
            IEnumerable<MdeBelegPositionReferenzChAnalyse> chAnalysen)
        {
            var result = new List<MdeBelegPositionReferenzChAnalyse>();

            // Returns an empty list rather than null, so callers can enumerate the result without
            // a null check.
            if (chAnalysen == null) { return result; }

            // Entries without a Type are dropped, since their value cannot be judged.
            foreach (var item in chAnalysen.Where(a => a.Type != null))
            {
                // None is dropped, Date needs IstwertDate and Text needs IstwertText; every other
                // type is treated as numeric and needs IstwertNum.
                switch ((Extensions.Data.UserDefinedFieldTypEnum)item.Type.Value)
                {
                    case Extensions.Data.UserDefinedFieldTypEnum.None:
                        break;
                    case Extensions.Data.UserDefinedFieldTypEnum.Date:
                        if (item.IstwertDate != null) result.Add(item);
                        break;
                    case Extensions.Data.UserDefinedFieldTypEnum.Text:
                        if (item.IstwertText != null) result.Add(item);
                        break;
                    default:
                        if (item.IstwertNum != null) result.Add(item);
                        break;
                }
            }

            return result;
        }
    }
}
