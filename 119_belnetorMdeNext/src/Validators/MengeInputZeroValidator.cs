using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>
    /// Validator für eine Menge = 0
    /// </summary>
    public class MengeInputZeroValidator : IAsyncValidator<decimal?>
    {
        #region Validate

        /// <summary>
        /// Validate-Methode für einen Mengen-Input
        /// </summary>
        /// <param name="mdeBuilder">Belegbuilder mit vorhandenen Einstellungen der Belegart</param>
        /// <param name="menge">Angegebene Menge</param>
        /// <returns>ValidationMessage mit Info über evetuelle Warning oder Error</returns>
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, decimal? menge)
        {
            // Synchronous check returned as a completed task.
            return Task.FromResult(ValidateIntern(mdeBuilder, menge));
        }

        #endregion

        #region Validaors

        /// <summary>
        /// Validate Method - wrapper for all other validate methods
        /// </summary>
        /// <param name="mdeBuilder">MdeBuilder</param>
        /// <param name="menge">Menge</param>
        /// <returns>ValidationMessage</returns>
        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, decimal? menge)
        {
            // Setting 10025: 0 turns the check off, 1 warns and lets the user continue, and any
            // other value blocks the booking.
            int zeroMengeCheck = mdeBuilder.MdeBelegart.GetProperty<short>(10025); //Setting-Title = Darf Menge 0 sein
            if (zeroMengeCheck == 0)
                return new ValidationMessage(ValidationMessageType.None);

            string invalidMessage = null;

            // A null quantity does not equal 0, so an empty input passes this check.
            if (menge == 0)
                invalidMessage = AppResources.ErrorMengeMustGreaterThan0;

            #region Return Messages

            if (string.IsNullOrWhiteSpace(invalidMessage))
                return new ValidationMessage(ValidationMessageType.None);

            // The warning text adds the continue prompt, so the user can confirm and keep the zero
            // quantity.
            if (zeroMengeCheck == 1)
                return new ValidationMessage(ValidationMessageType.Warning, invalidMessage + "\n" + AppResources.ConfirmationContinue);

            return new ValidationMessage(ValidationMessageType.Error, invalidMessage);

            #endregion
        }

        #endregion
    }
}
