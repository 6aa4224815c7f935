using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>
    /// Validate, ob FA-Beleg empfangen wurde
    /// </summary>
    public class MdeRueckmeldungFaNotNullValidator : IAsyncValidator<MdeRueckMeldungenItem>
    {
        #region Validate - Not Null

        /// <summary>
        /// Validate Method, wenn Resource for MdeRueckmeldungenItem available
        /// </summary>
        /// <param name="mdeBuilder">MdeBuilder</param>
        /// <param name="item">MdeRueckmeldungenItem</param>
        /// <returns>ValidationMessage</returns>
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeRueckMeldungenItem item)
        {
            // Synchronous check wrapped in a completed task to fit the async validator interface;
            // the builder is not used.
            return Task.FromResult(ValidateIntern(item));
        }

        #endregion

        #region Validaors

        /// <summary>
        /// Validate Method - wrapper for all other validate methods
        /// </summary>
        /// <param name="item">MdeRueckmeldungenItem</param>
        /// <returns>ValidationMessage</returns>
        private ValidationMessage ValidateIntern(MdeRueckMeldungenItem item)
        {
            // A zero ReferenzBelID means no production order was received for this entry, and that
            // is always an error, with no warning mode.
            if (item.ReferenzBelID == 0)
                return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorFaBelegInitFailed);

            // Any non-zero reference passes; the order itself is not looked up here.
            return new ValidationMessage(ValidationMessageType.None);
        }

        #endregion
    }
}
