/*
 * Checks whether a storage place already holds positions with an article number in the list whose
 * id is stored as text in MdeBeleg.Empfaenger. Those positions are loaded asynchronously through
 * IVBelegeDataProvider, using the builder's navigation. Property 10099 of the document type then
 * turns a hit into success, warning or error.
 */
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class InventurLagerplatzValidator : IAsyncValidator<LagerplaetzeItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            return ValidateIntern(mdeBuilder, lpItem);
        }

        private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            // Property 10099 selects the mode. The fallback -1 means the property is unset, and it
            // is mapped to 2, so an unset mode behaves like the blocking one.
            short leerMode = mdeBuilder.MdeBelegart.GetProperty<short>(10099, -1);
            if (leerMode == -1)
                leerMode = 2;

            if (leerMode == 0)
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            // When int.TryParse rejects Empfaenger, validation stops with an error before any
            // query is made.
            if (!int.TryParse(mdeBuilder.MdeBeleg.Empfaenger, out var ziellisteId))
                return new ValidationMessage(ValidationMessageType.ERROR, "Invalid cast ZiellisteId");

            var dataprovider = new IVBelegeDataProvider(mdeBuilder._navigation);
            var mdePosns = await dataprovider.GetLagerplatzPositionen(ziellisteId, lpItem.PlatzID);

            // A null result from the provider is treated like an empty one, so the place counts as
            // free.
            if (mdePosns == null)
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            // Only positions on this exact place that carry a non-blank article number count;
            // positions without an article never block the place.
            if (!mdePosns.Any(a => a.LagerPlatzID == lpItem.PlatzID && !string.IsNullOrWhiteSpace(a.Artikelnummer)))
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            // Mode 1 warns and appends the continue prompt so the user can confirm, while mode 2
            // blocks.
            if (leerMode == 1)
                return new ValidationMessage(ValidationMessageType.WARNING,
                    AppResources.InventurLeerLagerplatzOverBestand + "\n" + AppResources.ConfirmationContinue);

            if (leerMode == 2)
                return new ValidationMessage(ValidationMessageType.ERROR,
                    AppResources.InventurLeerLagerplatzOverBestand);

            // Any other mode value, for example 3, falls through to success.
            return new ValidationMessage(ValidationMessageType.SUCCESS);
        }
    }
}
