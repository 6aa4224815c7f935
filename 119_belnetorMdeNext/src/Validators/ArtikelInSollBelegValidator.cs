/*
 * Checks a scanned article and variant pair against the positions of the builder's SollBeleg,
 * matching on both Artikelnummer and AuspraegungID. Without a SollBeleg every pair passes. A pair
 * with no matching position is an error, or only a question when the document type allows wrong
 * articles. A pair whose matching positions are all fulfilled always asks for confirmation.
 */
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class ArtikelInSollBelegValidator : IAsyncValidator<System.Tuple<Data.ArtikelItem, Data.ArtikelVariantenItem>>
    {
        public Task<Data.ValidationMessage> ValidateAsync(Builders.MdeBelegBuilderBase mdeBuilder, System.Tuple<ArtikelItem, ArtikelVariantenItem> artItem)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, artItem));
        }

        private Data.ValidationMessage ValidateIntern(Builders.MdeBelegBuilderBase mdeBuilder, System.Tuple<ArtikelItem, ArtikelVariantenItem> artItem)
        {
            if (mdeBuilder.SollBeleg == null)
                return new Data.ValidationMessage(Data.ValidationMessageType.Information);

            string message = null;
            // An article present only with another AuspraegungID still counts as missing.
            if (!mdeBuilder.SollBeleg.Positionen.Exists(a => a.Artikelnummer == artItem.Item1.Artikelnummer && a.AuspraegungID == artItem.Item2.AuspraegungID))
                message = string.Format(AppResources.ArtikelNotInSollBeleg, artItem.Item1.Artikelnummer, artItem.Item2.AuspraegungID);
            else
            {
                var sollPos = mdeBuilder.SollBeleg.Positionen.Where(a => a.Artikelnummer == artItem.Item1.Artikelnummer && a.AuspraegungID == artItem.Item2.AuspraegungID);
                // This question is returned regardless of IstFalscheArtikelZulaessigBool; a single
                // position with Fullfilled false lets the pair pass.
                if (!sollPos.Any(a => a.Fullfilled == false))
                {
                    return new Data.ValidationMessage(Data.ValidationMessageType.Question, string.Format(AppResources.ArtikelNotInSollBelegFullFilled, artItem.Item1.Artikelnummer, artItem.Item2.AuspraegungID) + "\n" + AppResources.ConfirmationContinue);
                }
            }

            // message stays null when an unfulfilled matching position exists, which yields
            // Information.
            if (string.IsNullOrWhiteSpace(message))
                return new Data.ValidationMessage(Data.ValidationMessageType.Information);

            //Wenn falsche Artikel zulässig sind, soll beim Scannen von falschen Artikeln nur gewarnt werden
            return mdeBuilder.MdeBelegart.IstFalscheArtikelZulaessigBool ? new Data.ValidationMessage(Data.ValidationMessageType.Question, message + "\n" + AppResources.ConfirmationContinue) : new Data.ValidationMessage(Data.ValidationMessageType.Error, message);
        }
    }
}
