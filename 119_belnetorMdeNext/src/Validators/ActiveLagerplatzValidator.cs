/*
 * Validates a storage place by checking that its storage location is active, and returns an error
 * naming the place's short name if it is not. The check runs synchronously, and ValidateAsync only
 * wraps its result in a completed task.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class ActiveLagerplatzValidator :
    IAsyncValidator<LagerplaetzeItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, LagerplaetzeItem lpItem)
        {
            return Task.FromResult(ValidateIntern(lpItem));
        }

        /// <summary>
        /// Prüft Lagerort
        /// </summary>
        private ValidationMessage ValidateIntern(LagerplaetzeItem lpItem)
        {
            // A null item or a null location throws instead of returning a message, so callers
            // must pass a place whose Lagerort is loaded.
            if(lpItem?.Lagerort == null)
                throw new ArgumentNullException("Lagerort");

            if(!lpItem.Lagerort.AktivBool)
                return new ValidationMessage(ValidationMessageType.Error, string.Format(
                    AppResources.ErrorLagerortInactive,
                    lpItem.Kurzbezeichnung));
            

            // Everything is fine
            return new ValidationMessage(ValidationMessageType.Ok);
        }
    }
}
