/*
 * Compares a position's quantity with what remains open on the builder's production order. The
 * check is off when there is no production order or when property 10003 is zero. Mode 1 asks for
 * confirmation on an excess, and any other non-zero mode makes it an error.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class MdeBelegPositionMengeNotBiggerFaMengeValidator :
        IAsyncValidator<MdeBelegPosition>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item));
        }

        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition item)
        {
            var faBeleg = mdeBuilder.FaBeleg;
            if (faBeleg == null)
                return new ValidationMessage(ValidationMessageType.Ok);

            short modus = mdeBuilder.MdeBelegart.GetProperty<short>(10003); // PpsMaxMengenmodus
            if (modus == 0)
                return new ValidationMessage(ValidationMessageType.Ok);

            // Overproduction clamps the remainder to zero. Example: an order quantity of 100 with
            // an actual quantity of 110 gives 0, so any positive quantity exceeds it.
            decimal restMenge = faBeleg.Fertigungmenge - faBeleg.Istmenge;
            if (restMenge < 0)
                restMenge = 0;

            string strErr = null;
            // The remainder shown in the message is rounded to the order's DezimalstellenLager.
            if (item.Menge > restMenge)
                strErr = string.Format(AppResources.ErrorMengeIsGreaterThanRestMengePpsFm, Math.Round(restMenge, faBeleg.DezimalstellenLager));

            if (string.IsNullOrWhiteSpace(strErr))
                return new ValidationMessage(ValidationMessageType.Ok);

            if (modus == 1)
                return new ValidationMessage(ValidationMessageType.Confirmation, strErr + "\n" + AppResources.ConfirmationContinue);

            return new ValidationMessage(ValidationMessageType.Error, strErr);
        }
    }
}
