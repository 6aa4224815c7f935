/*
 * Asks for confirmation when a batch's remaining shelf life no longer allows delivery. The mode
 * comes from document type property 10023, and the batch passes if that property cannot be read,
 * is None, or is customer-specific with no recipient. Otherwise RestlaufzeitCalculator derives the
 * last delivery date from the mode, the recipient, the article and the batch's creation and expiry
 * dates.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;

namespace belnetor.Mde.Next.Validators
{
    public class ChargeRestlaufzeitValidator :
        IAsyncValidator<Tuple<ArtikelItem, ChargeBestandItem>>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<ArtikelItem, ChargeBestandItem> item)
        {
            return ValidateIntern(mdeBuilder, item);
        }

        private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, Tuple<ArtikelItem, ChargeBestandItem> item)
        {

            RestlaufzeitMode mode;

            try
            {
                mode = (RestlaufzeitMode)mdeBuilder.MdeBelegart.GetProperty<short>(10023); // RestlaufzeitVorschlag
            }
            catch
            {
                // Any exception while reading the property is treated as no check configured.
                return new ValidationMessage(ValidationMessageType.Ok);
            }

            if (mode == RestlaufzeitMode.None)
                return new ValidationMessage(ValidationMessageType.Ok);

            if (string.IsNullOrWhiteSpace(mdeBuilder.MdeBeleg.Empfaenger) && mode == RestlaufzeitMode.Kundenspezifisch)
                return new ValidationMessage(ValidationMessageType.Ok);

            DateTime? lieferDeadine = await RestlaufzeitCalculator.GetLastLieferdate(mode, mdeBuilder.MdeBeleg.Empfaenger, item.Item1, item.Item2.ErstelltDatum, item.Item2.Verfallsdatum);

            // A deadline before today requires confirmation, while a null deadline or a date of
            // today or later passes.
            if (lieferDeadine.HasValue && lieferDeadine.Value < DateTime.Today)
            {
                return new ValidationMessage(ValidationMessageType.Confirmation, string.Format(AppResources.ErrorLieferDeadlineExpired,
                    lieferDeadine.Value.ToShortDateString()) + "\n" + AppResources.ConfirmationContinue);
            }

            return new ValidationMessage(ValidationMessageType.Ok);
        }
    }
}
