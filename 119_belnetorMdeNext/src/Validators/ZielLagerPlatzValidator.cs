/*
 * Checks that a chosen target place (Item2) is one of an allowed set (Item1), with property 10057
 * choosing the reaction. Mode 0 lets every place through, and so does a null or empty set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{

    public class ZielLagerPlatzValidator : IAsyncValidator<Tuple<IEnumerable<LagerplaetzeItem>, LagerplaetzeItem>>
    {

        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder,
            Tuple<IEnumerable<LagerplaetzeItem>, LagerplaetzeItem> item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item));
        }

        ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder,
            Tuple<IEnumerable<LagerplaetzeItem>, LagerplaetzeItem> item)
        {
            short modusZielGleich = mdeBuilder.MdeBelegart.GetProperty<short>(10057);

            if (modusZielGleich == 0 || item.Item1 == null || !item.Item1.Any())
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            // Places are matched by PlatzID only. Mode 1 warns with the continue prompt and mode 2
            // errors; any other mode, for example 3, passes even when the place is not in the set.
            if (!item.Item1.Any(a => a.PlatzID == item.Item2.PlatzID))
            {
                if (modusZielGleich == 1)
                    return new ValidationMessage(ValidationMessageType.WARNING,
                        AppResources.ErrorLpNoEqualAllowedLp + "\n" + AppResources.ConfirmationContinue);
                if (modusZielGleich == 2)
                    return new ValidationMessage(ValidationMessageType.ERROR,
                        AppResources.ErrorLpNoEqualAllowedLp ?? "");
            }

            return new ValidationMessage(ValidationMessageType.SUCCESS);
        }
    }
}
