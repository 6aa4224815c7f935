/*
 * Applies the same mode logic as the list-based check, but looks only at positions already held in
 * memory on MdeBeleg. It therefore runs synchronously and wraps its result in a completed task. A
 * place counts as occupied when a ZIELPLATZ position points to it, and property 10099 then picks
 * success, warning or error.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class InventurLeerLagerplatzValidator : IAsyncValidator<LagerplaetzeItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, lpItem));
        }

        ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            // An unset mode (-1) defaults to 2, so the check blocks unless the document type turns
            // it off with 0.
            short leerMode = mdeBuilder.MdeBelegart.GetProperty<short>(10099, -1);
            if (leerMode == -1)
                leerMode = 2;

            if (leerMode == 0)
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            // Positions of other types on the same place are ignored.
            if (!mdeBuilder.MdeBeleg.Positionen.Exists(a =>
                a.LagerPlatzID == lpItem.PlatzID && a.PosType == MdePositionsType.ZIELPLATZ))
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            if (leerMode == 1)
                return new ValidationMessage(ValidationMessageType.WARNING,
                    AppResources.InventurLeerLagerplatzOverBestand + "\n" + AppResources.ConfirmationContinue);

            if (leerMode == 2)
                return new ValidationMessage(ValidationMessageType.ERROR,
                    AppResources.InventurLeerLagerplatzOverBestand);

            // Mode values other than 0, 1 and 2 pass.
            return new ValidationMessage(ValidationMessageType.SUCCESS);
        }
    }
}
