/*
 * Checks whether a scanned article is active, using a short setting of the document type read
 * under key 10102 to decide the outcome for inactive articles. The work is synchronous and its
 * result is wrapped in a completed task.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;

namespace belnetor.Mde.Next.Validators
{
    public class ArtikelInAktiveValidator : IAsyncValidator<Data.ArtikelItem>
    {
        public Task<Data.ValidationMessage> ValidateAsync(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item));
        }

        private Data.ValidationMessage ValidateIntern(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            Data.ValidationMessage result = new Data.ValidationMessage(Data.ValidationMessageType.Information);

            short property = mdeBuilder.MdeBelegart.GetProperty<short>(10102);
            // Aktiv equal to -1 counts as active and passes; any other value, including 0, goes on
            // to the setting.
            if (item.Aktiv == -1)
                return result;

            string message = string.Format(AppResources.ErrorArtikelNotActive, item.Artikelnummer);
            // Setting 1 asks the user to confirm continuing and 2 is a blocking error. Any other
            // value, such as 0, lets an inactive article pass with Information.
            if (property == 1)
            {
                return new Data.ValidationMessage(Data.ValidationMessageType.Question, message + "\n" + AppResources.ConfirmationContinue);
            }
            else if (property == 2)
            {
                return new Data.ValidationMessage(Data.ValidationMessageType.Error, message);
            }

            return result;
        }
    }
}
