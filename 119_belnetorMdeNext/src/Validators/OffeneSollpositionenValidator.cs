/*
 * Validator for MdeBeleg items that returns a Valid message for every input. Both the branch for a
 * builder without a SollBeleg and the remaining path produce Valid, and the result is wrapped in
 * an already completed task.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    public class OffeneSollpositionenValidator : IAsyncValidator<MdeBeleg>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeBeleg item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder));
        }

        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder)
        {

            if (mdeBuilder.SollBeleg is null)
                return new(ValidationMessageType.Valid);          

            return new(ValidationMessageType.Valid);
        }
    }
}
