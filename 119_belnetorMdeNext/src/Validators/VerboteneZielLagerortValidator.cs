/*
 * Checks a target storage place in two steps. The first step compares it against the forbidden
 * list in property 10062. The second applies the Sperrlager flag of its Lagerort as configured by
 * property 10107. A place in the forbidden list errors before the Sperrlager step runs.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{

    public class VerboteneZielLagerortValidator : IAsyncValidator<LagerplaetzeItem>
    {

        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, lpItem));
        }

        ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            // The list is split on ';' and matched exactly against Lagerkennung, and a blank
            // property skips this step.
            string verbotsFilter = mdeBuilder.MdeBelegart.GetProperty<string>(10062);

            if (!string.IsNullOrWhiteSpace(verbotsFilter))
            {
                string[] filterList = verbotsFilter.Split(';');

                if (Array.Exists(filterList, v => v == lpItem.Lagerkennung))
                    return new ValidationMessage(ValidationMessageType.ERROR,
                        string.Format(AppResources.ErrorLagerortFobidden, lpItem.Lagerkennung));
            }

            // Mode 0 ignores the Sperrlager flag, 1 warns with a continue prompt, and any value
            // above 1 errors.
            short modusIstSperrlager = mdeBuilder.MdeBelegart.GetProperty<short>(10107);
            if (modusIstSperrlager > 0)
            {
                if (lpItem.Lagerort.IstSperrlagerBool)
                {
                    var msg = string.Format(AppResources.ErrorLagerortIstSperrlager, lpItem.Kurzbezeichnung);
                    return modusIstSperrlager == 1
                        ? new ValidationMessage(ValidationMessageType.WARNING, msg + "\n" + AppResources.ConfirmationContinue)
                        : new ValidationMessage(ValidationMessageType.ERROR, msg);
                }
            }

            // Reached when the place is not forbidden and either the mode is off or the Lagerort
            // is not a Sperrlager.
            return new ValidationMessage(ValidationMessageType.SUCCESS);
        }
    }
}
