/*
 * Always returns an Information result in an already completed task, whatever builder or article
 * is passed, so articles are never blocked.
 */
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    public class ArtikelAktivValidator : IAsyncValidator<Data.ArtikelItem>
    {
        public Task<Data.ValidationMessage> ValidateAsync(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            return Task.FromResult(ValidateIntern());
        }

        private Data.ValidationMessage ValidateIntern()
        {
            return new Data.ValidationMessage(Data.ValidationMessageType.Information);
        }
    }
}
