/*
 * Checks that a scanned article number equals the Artikelnummer of the FaBeleg held by a
 * MdeBelegBuilderPps. Setting 10002 of the document type decides whether a mismatch is ignored,
 * asks for confirmation or is an error.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;

namespace belnetor.Mde.Next.Validators
{
    public class ArtikelInFaValidator : IAsyncValidator<Data.ArtikelItem>
    {
        public Task<Data.ValidationMessage> ValidateAsync(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item));
        }

        private Data.ValidationMessage ValidateIntern(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            Data.ValidationMessage result = new Data.ValidationMessage(Data.ValidationMessageType.Information);

            // Calling this validator with any builder other than MdeBelegBuilderPps throws
            // ArgumentException instead of returning a message.
            var builder = mdeBuilder as MdeBelegBuilderPps ?? throw new System.ArgumentException("Validator only for MdeBelegBuilderPps");

            short property = mdeBuilder.MdeBelegart.GetProperty<short>(10002);
            // Setting 0 switches the check off before FaBeleg is looked at.
            if (property == 0)
                return result;

            // Without a FaBeleg there is nothing to compare, so the article passes.
            if (builder.FaBeleg == null)
                return result;

            if (builder.FaBeleg.Artikelnummer == item.Artikelnummer)
                return result;

            string message = string.Format(AppResources.FMArtikelInvalid, item.Artikelnummer);
            // 1 gives a Question with the continue prompt and 2 an Error; values outside 0 to 2
            // fall through to Information.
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
