using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Validators;
using Xamarin.Forms;
using xi = System.Globalization.CultureInfo;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        #region Methoden

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls ScanPaletteInPositionenMatch
        public async Task<bool> ScanPaletteInPositionenMatch(PalettenItem palItem, bool forceAdd = false)
        {
            // For a stock-affecting document type (Bestandswirkung 1), the location already on the
            // current position wins over the pallet's own location.
            var lp = (MdeBuilder.MdeBelegart.Bestandswirkung == 1 && MdeBelegPosition.Lagerplatz != null) ? MdeBelegPosition.Lagerplatz : palItem.LagerPlatz;
            SetPaletteLagerplatz(palItem, lp);

            if (!await ValidatePalette(palItem)) return false;

            // The last returned position becomes mdePos, the one that gets the quantity suggestion
            // and is shown afterwards; an empty result aborts.
            var positionen = await MdeBuilder.AddPalette(palItem, lp, MdeBelegPosition.SollBelegPosition);
            MdeBelegPosition mdePos = positionen.LastOrDefault();

            if (mdePos == null)
                return false;

            if ((MdeBuilder.MdeBelegart.OnlineKommissionierungModus == (short)OnlineKommissionierungModi.AktiveGeräte || MdeBuilder.MdeBelegart.OnlineKommissionierungModus == (short)OnlineKommissionierungModi.AktiveGerätePositionsbasierend) && !_inKommProcess && !MdeBuilder.MdeBeleg.Positionen.Contains(MdeBelegPosition))
            {
                await HandleOnlineKommissionierungMode(MdePositionsType.None);
            }

            // With more than one resulting position, each one is added and the position is
            // finished instead of auto-confirmed, and no quantity suggestion is made.
            if(positionen.Count() > 1)
                forceAdd = true;
                
            foreach (var position in positionen)
            {
                // Any failing position aborts the whole scan and returns false, so positions
                // already added earlier in this loop stay added.
                if (!(await new MdeBelPosValidator().ValidateAsync(MdeBuilder, position))) return false;

                // Gescannte Palette darf nicht in die originale Belegposition hinzugefügt werden.
                if (position == mdePos && !string.IsNullOrWhiteSpace(position.Artikelnummer) && !forceAdd)
                    continue;

                await new MdeBelegPositionHelper().RefreshBezeichnungByMdeBelegart(MdeBuilder, position);
                await AddPosition(position, true);

                await MdeBuilder.LockSollBelegPosition(position.SollBelegPosition, false);

                await MdeBuilder.InsertGescanntePosition(position);
            }

            if (!forceAdd)
            {
                var suggestMenge = await MengenVorschlagHandlerPps.SuggestMenge(MdeBuilder, mdePos);
                // A negative base quantity counts as no suggestion and leaves Menge unchanged.
                if (suggestMenge != null && suggestMenge.MengeBasis >= 0)
                {
                    // Ohne Einheit zuweisen, da im Moment nur 1 vorgeschlagen wird.
                    Menge = mdePos.MengenCalculator.GetMenge(suggestMenge.MengeBasis, mdePos.MengeArt.GetValueOrDefault(), false).ToString();
                }

                // On a simple pallet, lots and serials are cleared only on the first reference of
                // mdePos.
                if (palItem.IsSimplePalette)
                {
                    var rf = mdePos.Referenzen.FirstOrDefault();
                    rf?.Chargen.Clear();
                    rf?.Serien.Clear();
                }
            }

            await SetPosition(mdePos, false);

            Kurzbezeichnung = mdePos.Lagerplatz?.Kurzbezeichnung;

            if (!forceAdd)
                await PositionAutoBestaetigen();
            else
            {
                await AfterPositionErfassungDone();
                // For documents without a target document, the current position is reset after
                // finishing.
                if (!MdeBuilder.MdeBelegart.IstSollBelegBool)
                    await SetPosition(null, false);
            }

            return true;
        }
#endif

        #endregion
    }
}
