/*
 * Blocks storage places whose Lagerkennung appears in the semicolon-separated list in property
 * 10038 of the document type. Document types with Bestandswirkung 1 skip the check, and so does an
 * empty or blank list.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class VerboteneLagerortValidator : IAsyncValidator<LagerplaetzeItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, lpItem));
        }

        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            string verbotsFilter = mdeBuilder.MdeBelegart.GetProperty<string>(10038);

            if (mdeBuilder.MdeBelegart.Bestandswirkung == 1)
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            if (string.IsNullOrWhiteSpace(verbotsFilter))
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            // Entries are neither trimmed nor compared case-insensitively, so a Lagerkennung
            // matches only an entry that is exactly equal to it.
            string[] filterList = verbotsFilter.Split(';');

            if (Array.Exists(filterList, v => v == lpItem.Lagerkennung))
                return new ValidationMessage(ValidationMessageType.ERROR,
                    string.Format(AppResources.ErrorLagerortFobidden, lpItem.Lagerkennung));
            else
                return new ValidationMessage(ValidationMessageType.SUCCESS);
        }
    }
}
