using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>
    /// Validator für Menge, die größer ist als die Sollmenge (Rest) an der ensprechenden Position
    /// </summary>
    public class MengeGreaterThanSollPosRestValidator : IAsyncValidator<Tuple<MdeBelegPosition, decimal?>>
    {
        #region Validate

        /// <summary>
        /// Validate-Methode für einen Mengen-Input
        /// </summary>
        /// <param name="mdeBuilder">Belegbuilder mit dem aktuellen MDE-Beleg</param>
        /// <param name="items">Tupel aus Position mit MdeBelegPosition und angegebener Menge</param>
        /// <returns>ValidationMessage mit Info über evetuelle Warning oder Error</returns>
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, decimal?> items)
        {
            // Synchronous check returned as a completed task.
            return Task.FromResult(ValidateIntern(mdeBuilder, items));
        }

        #endregion

        #region Validaors

        /// <summary>
        /// Validate Method - wrapper for all other validate methods
        /// </summary>
        /// <param name="mdeBuilder">MdeBuilder</param>
        /// <param name="items">Tupel aus Position und angegebener Menge</param>
        /// <returns>ValidationMessage</returns>
        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, decimal?> items)
        {
            //Check Menge mit Bestelldaten/Soll-Beleg bzw. Auftragsdaten/Soll-Beleg
            if (items.Item1?.SollBelegPosition == null)
                return new ValidationMessage(ValidationMessageType.None);

            // Only positions linked to a target document reach this point; the guard above lets
            // all others pass.
            var mdePos = items.Item1;
            // RestMenge is nullable; if it is null, sollMenge stays null, the comparison below is
            // false and no warning is shown.
            var sollMenge = mdePos.SollBelegPosition.RestMenge;

            //Wenn die Position bereits im Beleg ist, zur Sollmenge die Positionsmenge dazurechnen
            if (mdeBuilder.MdeBeleg.PositionenFlattern().Any(p => p == items.Item1))
                sollMenge += items.Item1.Menge;

            // Re-editing an existing position must not count its own quantity twice; for example a
            // rest of 5 with 3 already booked on this position allows 8.
            if (sollMenge < items.Item2.GetValueOrDefault())
                return new ValidationMessage(ValidationMessageType.Warning,
                    string.Format(AppResources.MengeGreaterThanSollPosRest + "\n" + AppResources.ConfirmationContinue,
                     mdePos.Artikelnummer, items.Item2.GetValueOrDefault().ToString($"N{mdePos.MengeNKS}"), sollMenge.GetValueOrDefault().ToString($"N{mdePos.MengeNKS}")));

            return new ValidationMessage(ValidationMessageType.None);
        }

        #endregion
    }
}
