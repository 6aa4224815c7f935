/*
 * Checks that the chosen batch is one of the target batches listed on the references of the
 * position's SollBelegPosition. The check is off when SollChargenModus is zero or no target
 * position exists, and it passes when no target batches are listed. A mismatch asks for
 * confirmation in mode 1 and is an error in any other non-zero mode.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class SollChargeValidator :
        IAsyncValidator<Tuple<MdeBelegPosition, ChargeBestandItem>>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, ChargeBestandItem> item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item.Item1, item.Item2));
        }

        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, ChargeBestandItem charge)
        {
            if (mdeBuilder.MdeBelegart.SollChargenModus == 0)
                return new ValidationMessage(ValidationMessageType.Ok);

            if (mdePos.SollBelegPosition == null)
                return new ValidationMessage(ValidationMessageType.Ok);

            var sollChargen = mdePos.SollBelegPosition.Referenzen.SelectMany(a => a.Chargen);

            // Batch numbers compare case-insensitively, so 'ab12' matches 'AB12'.
            if (!sollChargen.Any() || sollChargen.Any(a => a.Charge.ToLower() == charge.Charge.ToLower()))
                return new ValidationMessage(ValidationMessageType.Ok);

            // The message lists every target batch as stored, separated by commas.
            var sollChargenAsString = string.Join(", ", sollChargen.Select(a => a.Charge));
            string strErr = string.Format(AppResources.ErrorChargeNotInSollChargen, charge.Charge, sollChargenAsString);

            if (mdeBuilder.MdeBelegart.SollChargenModus == 1)
                return new ValidationMessage(ValidationMessageType.Confirmation, strErr + "\n" + AppResources.ConfirmationContinue);

            return new ValidationMessage(ValidationMessageType.Error, strErr);
        }
    }
}
