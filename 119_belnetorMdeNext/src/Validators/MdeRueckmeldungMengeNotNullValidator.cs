/*
 * Delegates the zero-quantity check for a feedback item to MengeInputZeroValidator, passing the
 * builder and only the item's Menge. That validator's message is returned unchanged.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class MdeRueckmeldungMengeNotNullValidator : IAsyncValidator<MdeRueckMeldungenItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeRueckMeldungenItem item)
        {
            return ValidateIntern(mdeBuilder, item);
        }

        async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, MdeRueckMeldungenItem item)
        {
            return await new MengeInputZeroValidator().ValidateAsync(mdeBuilder, item.Menge);
        }
    }
}
