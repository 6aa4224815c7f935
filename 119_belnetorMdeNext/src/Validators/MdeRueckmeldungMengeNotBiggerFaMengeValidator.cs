/*
 * Checks the quantity of a MdeRueckMeldungenItem against the open quantity of the builder's
 * FaBeleg. The open quantity is Fertigungmenge minus Istmenge, rounded to DezimalstellenLager.
 * Property 10003 decides the outcome of an excess: 0 switches the check off, 1 makes it a warning,
 * and any other value makes it an error. Without a FaBeleg the check always passes.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class MdeRueckmeldungMengeNotBiggerFaMengeValidator : IAsyncValidator<MdeRueckMeldungenItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeRueckMeldungenItem item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item));
        }

        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, MdeRueckMeldungenItem item)
        {
            if (mdeBuilder.FaBeleg == null) return new ValidationMessage(ValidationMessageType.SUCCESS);

            var modus = mdeBuilder.MdeBelegart.GetProperty<short>(10003);
            if (modus == 0) return new ValidationMessage(ValidationMessageType.SUCCESS);

            var fabeleg = mdeBuilder.FaBeleg;

            string message = null;

            // Check max mended Menge
            var rstMng = Math.Round(fabeleg.Fertigungmenge - fabeleg.Istmenge, fabeleg.DezimalstellenLager);
            // A negative open quantity is clamped to 0. For example, Fertigungmenge 10 and
            // Istmenge 12 give -2, so any positive quantity is then too much.
            if (rstMng < 0)
                rstMng = 0;

            // A null quantity counts as 0 and passes. Only a strictly greater value is rejected:
            // with an open quantity of 2.5, quantity 3 fails and quantity 2.5 passes.
            if (item.Menge.GetValueOrDefault() > rstMng)
                message = string.Format(AppResources.ErrorMengeIsGreaterThanRestMengePpsFm,
                    Math.Round(rstMng, fabeleg.DezimalstellenLager));

            if (string.IsNullOrWhiteSpace(message))
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            // Mode 1 lets the user confirm, while every other nonzero mode blocks.
            if (modus == 1)
                return new ValidationMessage(ValidationMessageType.WARNING,
                    message + "\n" + AppResources.ConfirmationContinue);

            return new ValidationMessage(ValidationMessageType.ERROR, message);
        }
    }
}
