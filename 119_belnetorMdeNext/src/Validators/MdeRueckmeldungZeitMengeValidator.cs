using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>
    /// Validate, Menge > MdeBelegart.MaxMenge (Vorschlag)
    /// </summary>
    public class MdeRueckmeldungZeitMengeValidator : IAsyncValidator<MdeRueckMeldungenItem>
    {
        #region Validate

        /// <summary>
        /// Validate Method, wenn Resource for MdeRueckmeldungenItem available
        /// </summary>
        /// <param name="mdeBuilder">MdeBuilder</param>
        /// <param name="item">MdeRueckmeldungenItem</param>
        /// <returns>ValidationMessage</returns>
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeRueckMeldungenItem item)
        {
            // Synchronous check returned as a completed task.
            return Task.FromResult(ValidateIntern(mdeBuilder, item));
        }

        #endregion

        #region Validaors

        /// <summary>
        /// Validate Method - wrapper for all other validate methods
        /// </summary>
        /// <param name="mdeBuilder">MdeBuilder</param>
        /// <param name="item">MdeRueckmeldungenItem</param>
        /// <returns>ValidationMessage</returns>
        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, MdeRueckMeldungenItem item)
        {
            // The cast assumes a MdeBuilderPpsZeit; any other builder type gives null and the next
            // line throws a NullReferenceException.
            var belegBuilder = mdeBuilder as MdeBuilderPpsZeit;
            // On a start booking no quantity is entered yet, so there is nothing to check.
            if (belegBuilder.ZeitRmMode == ZeitRmMode.Start)
                return new ValidationMessage(ValidationMessageType.None);

            // check only for Rueckmeldung and Zeitrückmeldung
            if (!MengeVorschlagHandlerZeitPps.MengeSuggestionOn(belegBuilder))
                return new ValidationMessage(ValidationMessageType.None);

            // A MaxMenge of zero or less means no limit; for example a MaxMenge of 0 lets 500
            // pass, while a MaxMenge of 100 rejects 101.
            decimal maxPpsMenge = (decimal)belegBuilder.MdeBelegart.MaxMenge;
            if (item.Menge > maxPpsMenge && maxPpsMenge > 0)
                return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorMengeIsGreaterThanMaxAllowed, maxPpsMenge));

            return new ValidationMessage(ValidationMessageType.None);
        }

        #endregion
    }
}
