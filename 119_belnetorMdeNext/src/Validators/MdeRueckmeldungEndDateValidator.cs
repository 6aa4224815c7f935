using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>
    /// Validate, Ob EndZeit des MdeRueckmeldungenItem weiter als Startzeit und Pauseendzeit liegt
    /// </summary>
    public class MdeRueckmeldungEndDateValidator : IAsyncValidator<MdeRueckMeldungenItem>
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
            //Check MdeRueckmeldungenItem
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
            // Without a finish time there is nothing to compare, so an open entry passes
            // unchecked.
            if (item.DatumZeitEnde == null) return new ValidationMessage(ValidationMessageType.None);

            // Lifted DateTime comparison: if DatumZeitStart is null this is false and the entry
            // passes, so a missing start never raises an error.
            if (item.DatumZeitEnde < item.DatumZeitStart)
                return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorTimeEndeLowerThanStart);

            // Same null rule for PauseEnde: an entry without a break end skips both break checks.
            if (item.PauseEnde < item.DatumZeitStart)
                return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorTimePauseEndeLowerThanStart);

            // The order checked is start <= break end <= finish; equal times pass.
            if (item.PauseEnde > item.DatumZeitEnde)
                return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorTimeEndeLowerThanPauseEnde);

            // Checks stop at the first failure, so only one message is shown at a time.
            return new ValidationMessage(ValidationMessageType.None);
        }

        #endregion
    }
}
