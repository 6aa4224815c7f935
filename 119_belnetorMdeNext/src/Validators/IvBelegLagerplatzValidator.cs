/*
 * Rejects a storage place that is not part of the count list whose id is stored as text in
 * MdeBeleg.Empfaenger. Membership is decided by an awaited LagerplatzDefined call on
 * IVBelegeDataProvider, and there is no warning mode, only success or error.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class IVBelegLagerplatzValidator : IAsyncValidator<LagerplaetzeItem>
    {
        public async Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem item)
        {
            // An unparsable list id fails before the data provider is created or queried.
            if (!int.TryParse(mdeBuilder.MdeBeleg.Empfaenger, out var zaehllisteId))
                return new ValidationMessage(ValidationMessageType.ERROR,
                    AppResources.ErrorInalidValue + " 'ZaehllisteId'");

            var dataProvider = new IVBelegeDataProvider(null);
            var result = await dataProvider.LagerplatzDefined(zaehllisteId, item.PlatzID);
            if (!result)
            {
                // The message names the place by Kurzbezeichnung first and the document by
                // Referenznummer second, matching the order of the format placeholders.
                var msg = string.Format(AppResources.ErrorLagerplatzNotInInventur,
                    item.Kurzbezeichnung,
                    mdeBuilder.MdeBeleg.Referenznummer);

                return new ValidationMessage(ValidationMessageType.ERROR, msg);
            }

            return new ValidationMessage(ValidationMessageType.SUCCESS);
        }
    }
}
