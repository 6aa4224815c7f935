using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using Microsoft.Extensions.DependencyInjection;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>
    /// Validator für Menge, die größer ist als der vorhandene Lagerlagerbestand
    /// </summary>
    public class MengeGreaterThanLagerbestandValidator : IAsyncValidator<Tuple<MdeBelegPosition, decimal?>>
    {
        /// <summary>
        /// Resolved from the static service provider when the object is created, so Startup must be
        /// set up before this validator is built.
        /// </summary>
        private readonly ISettingsService _setService = Startup.ServiceProvider.GetService<ISettingsService>();

        #region Validate

        /// <summary>
        /// Validate-Methode für einen Mengen-Input (PPS-Rückmeldung/Material)
        /// </summary>
        /// <param name="mdeBuilder">Belegbuilder mit vorhandenen Einstellungen zur Bestandsprüfung</param>
        /// <param name="items">Tupel aus Position mit MdeBelegPosition und angegebener Menge</param>
        /// <returns>ValidationMessage mit Info über evetuelle Warning oder Error</returns>
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, decimal?> items)
        {
            // Stock is only looked up online; offline, every quantity passes without a stock
            // check.
            if (!_setService.Online)
                return Task.FromResult(new ValidationMessage { Type = ValidationMessageType.None });

            // The async check is returned directly without being awaited here.
            return ValidateIntern(mdeBuilder, items);
        }

        #endregion

        #region Validaors

        /// <summary>
        /// Validate Method - wrapper for all other validate methods
        /// </summary>
        /// <param name="mdeBuilder">MdeBuilder</param>
        /// <param name="items">Tupel aus Position und Mengeninput</param>
        /// <returns>ValidationMessage</returns>
        private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, decimal?> items)
        {
            //Lagerbestands-Check nur bei buchungsrelevantem MDE-Beleg durchführen.
            int compareMode = mdeBuilder.MdeBelegart.IstLagerbestandPruefen;

            // IstLagerbestandPruefen: 0 turns the check off, 1 warns at the storage place check,
            // and other values block there.
            if (compareMode == 0)
                return new ValidationMessage(ValidationMessageType.None);

            var mdePos = items.Item1;

            //Bestandsprüfung nur bei Lagerfühungsartikel durchführen
            if (!mdePos.ArtikelItem.LagerfuehrungBool)
                return new ValidationMessage(ValidationMessageType.None);

            // The input is converted to the base unit so it can be compared with stock in base
            // units.
            decimal mengeBasis = mdePos.MengenCalculator.GetMengeBasis(items.Item2.GetValueOrDefault(), mdePos.MengeArt.GetValueOrDefault(), false);

            #region Lagerplatz-Bestand - brauche ich, um LP-lose-bestandsart zu ermitteln!!!


            int lp;

            // Only booking types that act at a storage place use the source place; the others fall
            // back to the position's own place.
            if (mdeBuilder.MdeBelegart.Bestandswirkung != BestandswirkungType.AmLagerplatz)
                lp = 0;
            else
                lp = mdePos.HerkunftsLPKennung ?? mdePos.LagerPlatzID;

            // A source place of 0 also falls back to LagerPlatzID; if that is 0 too, the place
            // stock is taken as 0.
            if (lp == 0)
                lp = mdePos.LagerPlatzID;


            decimal? bestand;

            // With no place, the stock is 0, so any positive quantity fails the place check below.
            if (lp == 0)
                bestand = 0;
            else
                bestand = await new LagerplatzDataProvider().GetLagerbestand(mdeBuilder.MdeBeleg.Arbeitsplatz, lp, mdePos.Artikelnummer, mdePos.AuspraegungID);

            // The place stock is read in storage units and converted to the base unit before the
            // comparison.
            decimal bestandBasis = new MengenCalculator(mdePos.ArtikelItem)
                                                    .GetMengeBasis(bestand.GetValueOrDefault(), ArtikelMengenart.Lagereinheit, false);

            #endregion

            #region Gemeingesamt-Bestand

            var bestandAll = await new LagerbestandDataProvider().GetBestand(mdeBuilder.MdeBeleg.Arbeitsplatz, mdePos.Artikelnummer, mdePos.AuspraegungID, 0, null, false);

            // The total stock is the sum over all places and is then reduced by the reservations.
            decimal bestandBasisAll = bestandAll.Values.Sum(a => a.Bestand);

            #endregion

            #region Reservierte Bestand

            // Init must be awaited before the reserved quantities or the mode are read.
            var resHelper = new ReservierungHepler(mdeBuilder, mdePos);
            await resHelper.Init();

            decimal reservedMenge = resHelper.GetReservierteMengeBasis();

            // For a pallet position the total is replaced by the pallet's own quantity, less the
            // reservations for that pallet only.
            if(mdePos.PalettenPosItem != null)
            {
                bestandBasisAll = mdePos.PalettenPosItem.MengeBasis.GetValueOrDefault();
                reservedMenge = resHelper.GetReservierteMengeBasis(mdePos.PalettenPosItem.Versandeinheit, mdePos.PalettenPosItem.Belegjahr, mdePos.PalettenPosItem.StID);
                bestandBasisAll -= reservedMenge;
            }
            else
            {
                bestandBasisAll -= resHelper.GetReservierteMengeBasis();
            }

            #endregion

            #region Prüfung gegen LP-Bestand 

            //Prüfung gegen LP-Bestand
            if(mengeBasis > bestandBasis)
            {
                // The storage place check runs first, so its message wins even when the total
                // stock would also be too low.
                if (compareMode == 1)
                    return new ValidationMessage(ValidationMessageType.Warning, AppResources.ErrorMengeIsGreaterThanLagerbestand + "\n" + AppResources.ConfirmationContinue);

                return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorMengeIsGreaterThanLagerbestand);
            }

            #endregion

            #region Prüfung gegen gesamt Bestand - Reservierung

            // bestandBasisAll already has the reservations taken off (in Ignore mode none are
            // read), so a quantity above it is raised whether or not reservations make up the
            // gap; the reservation mode decides between warning and error.
            if (mengeBasis > bestandBasisAll)
            {
                if (resHelper.Mode == ReservierungCheckMode.Warning)
                    return new ValidationMessage(ValidationMessageType.Warning, AppResources.ErrorMengeIsGreaterThanLagerbestandAndReservierung + "\n" + AppResources.ConfirmationContinue);

                return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorMengeIsGreaterThanLagerbestandAndReservierung);
            }

            #endregion

            // Reaching this point means both stock checks passed or were skipped.
            return new ValidationMessage(ValidationMessageType.None);
        }

        #endregion
    }
}
