/*
 * Rejects a production order item whose IstBeendet is non-zero or whose IstEingelastet is not -1.
 * The finished check runs first, so an order that fails both reports only ErrorFaBeendet.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class FaBelegNotBeendetEingelastetValidator :
        IAsyncValidator<FaBelegItem>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, FaBelegItem item)
        {
            return Task.FromResult(ValidateIntern(item));
        }

        private ValidationMessage ValidateIntern(FaBelegItem item)
        {
            // Any non-zero value counts as finished, and for IstEingelastet only -1 is accepted.
            if (item.IstBeendet != 0)
                return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorFaBeendet);

            if (item.IstEingelastet != -1)
                return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorFaNichtEingelasted);

            return new ValidationMessage(ValidationMessageType.Ok);
        }
    }
}
