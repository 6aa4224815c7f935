/*
 * Flags a storage place whose location is a blocked storage location. Property 10022 sets the
 * behaviour: 1 asks for confirmation, 2 makes it an error, and any other value disables the check.
 * Document types with Bestandswirkung 1 always pass.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class SperrLagerOrtValidator :
        IAsyncValidator<LagerplaetzeItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, lpItem));
        }

        /// <summary>
        /// Prüft Lagerort
        /// </summary>
        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            // The property is read before the Bestandswirkung test, so it is fetched even when
            // that test ends the check.
            short warnMode = mdeBuilder.MdeBelegart.GetProperty<short>(10022);

            if (mdeBuilder.MdeBelegart.Bestandswirkung == 1)
                return new ValidationMessage(ValidationMessageType.Ok);

            if (warnMode != 1 && warnMode != 2)
                return new ValidationMessage(ValidationMessageType.Ok);

            // The place's Lagerort must be set when this line is reached.
            if (lpItem.Lagerort.IstSperrlagerBool)
            {
                string strErr = string.Format(AppResources.ErrorLagerortIstSperrlager, lpItem.Kurzbezeichnung);
                return warnMode == 1 ? new ValidationMessage(ValidationMessageType.Confirmation,
                    strErr + "\n" + AppResources.ConfirmationContinue) :
                    new ValidationMessage(ValidationMessageType.Error, strErr);
            }

            return new ValidationMessage(ValidationMessageType.Ok);
        }
    }
}
