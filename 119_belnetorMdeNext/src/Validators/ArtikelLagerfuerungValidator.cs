/*
 * Reports articles whose LagerfuehrungBool is false, with setting 10093 of the document type
 * choosing between a confirmation question (1) and an error (2).
 */
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    public class ArtikelLagerfuerungValidator : IAsyncValidator<Data.ArtikelItem>
    {
        public Task<Data.ValidationMessage> ValidateAsync(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item));
        }

        private Data.ValidationMessage ValidateIntern(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            short property = mdeBuilder.MdeBelegart.GetProperty<short>(10093);
            // Any non-zero setting enables the check, but only 1 and 2 produce a message. Other
            // values, and articles with LagerfuehrungBool true, end in Information at the bottom.
            if (property != 0)
            {
                if (!item.LagerfuehrungBool)
                {
                    string message = string.Format(Resources.AppResources.ErrorArtikelNotLagerfuehrend, item.Artikelnummer);
                    if (property == 1)
                    {
                        return new Data.ValidationMessage(Data.ValidationMessageType.Question, message + "\n" + Resources.AppResources.ConfirmationContinue);
                    }
                    else if (property == 2)
                    {
                        return new Data.ValidationMessage(Data.ValidationMessageType.Error, message);
                    }
                }
            }
            return new Data.ValidationMessage(Data.ValidationMessageType.Information);
        }
    }
}
