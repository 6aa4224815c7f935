using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>
    /// Validate, ob die Menge > die Sollmenge/Restmenge laut FA ist
    /// </summary>
    public class PpsMengeGreaterThanRestFaValidator : IAsyncValidator<decimal?>
    {
        #region Validate

        /// <summary>
        /// Validate-Methode für einen Mengen-Input
        /// </summary>
        /// <param name="mdeBuilder">Belegbuilder mit FA-Beleg und Einstellungen zur Mengenprüfung</param>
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
            // Without a production order there is no open rest to compare against.
            if (mdeBuilder.FaBeleg == null)
                return new ValidationMessage(ValidationMessageType.None);

            //Check Menge ggü. dem FA-Beleg
            var ppsMode = mdeBuilder.MdeBelegart.GetProperty<short>(10003);
            // Setting 10003: 0 turns the check off, 1 warns and lets the user continue, and any
            // other value blocks.
            if (ppsMode == 0)
                return new ValidationMessage(ValidationMessageType.None);

            var faBeleg = mdeBuilder.FaBeleg;
            string invalidMessage = null;

            // The open rest is the planned minus the booked quantity; for example 100 - 80 leaves
            // 20.
            decimal ppsRestmenge = faBeleg.Fertigungmenge - faBeleg.Istmenge;

            // Over-production makes the rest negative; clamping it to 0 means any positive input
            // is flagged.
            if (ppsRestmenge < 0)
                ppsRestmenge = 0;

            // A null quantity compares as false and passes.
            if (menge > ppsRestmenge)
                invalidMessage = string.Format(AppResources.ErrorMengeIsGreaterThanRestMengePpsFm, Math.Round(ppsRestmenge, faBeleg.DezimalstellenLager));

            #region Return Messages

            if (string.IsNullOrWhiteSpace(invalidMessage))
                return new ValidationMessage(ValidationMessageType.None);

            if (ppsMode == 1)
                return new ValidationMessage(ValidationMessageType.Warning, invalidMessage + "\n" + AppResources.ConfirmationContinue);

            return new ValidationMessage(ValidationMessageType.Error, invalidMessage);

            #endregion
        }

        #endregion
    }
}
