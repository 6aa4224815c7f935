/*
 * Runs per-charge checks for a position. For every charge in all of its references it builds a
 * ChargeBestandItem and passes it to mdeBuilder.Validator twice, first paired with the article and
 * then with the position itself. Missing expiry and creation dates are taken from the matching
 * charge on the position's pallet. The method returns false at the first failed check and true
 * otherwise.
 */
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Validators
{
    public class MdeBelPosValidator
    {
        public async Task<bool> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition pos)
        {
            return await ValidateIntern(mdeBuilder, pos);
        }

        private async Task<bool> ValidateIntern(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition pos)
        {
            // Positions without an article pass without any check, and so do positions with no
            // references or charges.
            if (pos.ArtikelItem == null)
                return true;

            foreach (var posRef in pos.Referenzen.SelectMany(a => a.Chargen))
            {
                var bestand = new ChargeBestandItem
                {
                    Artikel = pos.Artikelnummer,
                    AuspraegungId = pos.AuspraegungID,
                    Charge = posRef.Charge,
                    Bestand = posRef.Menge.GetValueOrDefault(),
                    Verfallsdatum = posRef.Verfallsdatum,
                    Freigabestatus = (short?) pos.PaletteItem?.FreigabeStatus
                };

                // Charges are matched to the pallet case-insensitively, because both names are
                // lower-cased before comparing.
                if (pos.PalettenPosItem != null &&
                    pos.PalettenPosItem.Chargen.Exists(a => a.Charge.ToLower() == bestand.Charge.ToLower()))
                {
                    var palBestand = pos.PalettenPosItem.Chargen.Find(a => a.Charge.ToLower() == bestand.Charge.ToLower());

                    // Dates already on the reference take priority; the pallet charge only fills
                    // gaps.
                    if (!bestand.Verfallsdatum.HasValue)
                        bestand.Verfallsdatum = palBestand?.Verfallsdatum;

                    if (!bestand.ErstelltDatum.HasValue)
                        bestand.ErstelltDatum = palBestand?.ErstelltDatum;
                    
                    palBestand = null;
                }

                // The article check runs first, and when it fails the position check for this
                // charge is skipped.
                var result = await mdeBuilder.Validator.Validate(new System.Tuple<ArtikelItem, ChargeBestandItem>
                    (pos.ArtikelItem, bestand));
                if (!result)
                    return false;

                result = await mdeBuilder.Validator.Validate(new System.Tuple<MdeBelegPosition, ChargeBestandItem>(pos, bestand));
                
                if (!result)
                    return false;
            }

            return true;
        }
    }
}
