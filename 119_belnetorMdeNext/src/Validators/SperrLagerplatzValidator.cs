/*
 * Rejects booking on a blocked storage place unless the document type allows blocked places. A
 * general block is checked first and reported with the Lagerkennung. Inventory documents then
 * pass, while other documents are rejected if the place is blocked for inventory, which is
 * reported with its short name.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class SperrLagerplatzValidator :
        IAsyncValidator<LagerplaetzeItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, lpItem));
        }

        /// <summary>
        /// Prüft Lagerplatz
        /// </summary>
        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            // This flag bypasses both the general block and the inventory block.
            if(mdeBuilder.MdeBelegart.GesperrteLagerplaetzeZulaessigBool)
                return new ValidationMessage(ValidationMessageType.Ok);

            if(lpItem.IstGesperrtBool)
            {
                string strErr = string.Format(AppResources.ErrorLagerplatzGesperrt, lpItem.Lagerkennung);
                return new ValidationMessage(ValidationMessageType.Error, strErr);
            }

            // Inventory documents are exempt only from the inventory block, because the general
            // block has already been checked above.
            if(mdeBuilder.MdeBelegart.IstInventurBool)
                return new ValidationMessage(ValidationMessageType.Ok);

            if (lpItem.IstGesperrtInventurBool)
            {
                string strErr = string.Format(AppResources.ErrorLagerplatzGespertByInventur, lpItem.Kurzbezeichnung);
                return new ValidationMessage(ValidationMessageType.Error, strErr);
            }

            return new ValidationMessage(ValidationMessageType.Ok);

        }
    }
}
