/*
 * Checks that a scanned article number appears as RessourceNummer in at least one position of the
 * FaBeleg held by a MdeBelegBuilderPps. Setting 10005 of the document type switches the check off
 * (0), makes a miss a confirmation question (1) or makes it an error (2).
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;

namespace belnetor.Mde.Next.Validators
{
    public class ArtikelInRessourceValidator : IAsyncValidator<Data.ArtikelItem>
    {
        public Task<Data.ValidationMessage> ValidateAsync(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item));
        }

        private Data.ValidationMessage ValidateIntern(Builders.MdeBelegBuilderBase mdeBuilder, Data.ArtikelItem item)
        {
            Data.ValidationMessage result = new Data.ValidationMessage(Data.ValidationMessageType.Information);

            // Any builder other than MdeBelegBuilderPps throws ArgumentException.
            var builder = mdeBuilder as MdeBelegBuilderPps ?? throw new System.ArgumentException("Validator only for MdeBelegBuilderPps");

            short property = mdeBuilder.MdeBelegart.GetProperty<short>(10005);
            if (property == 0)
                return result;

            if (builder.FaBeleg == null)
                return result;

            // One matching position is enough to pass; a FaBeleg with no positions always fails
            // the check.
            if (builder.FaBeleg.Positions.Exists(p => p.RessourceNummer == item.Artikelnummer))
                return result;

            string message = string.Format(AppResources.ArtikelNotInRessource, item.Artikelnummer);
            // Setting values other than 1 and 2 let a missing article pass with Information.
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
