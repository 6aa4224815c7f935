using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>
    /// Validate, ob die Menge > die Sollmenge/Restmenge laut POS ist
    /// </summary>
    public class PpsMengeGreaterThanRestValidator : IAsyncValidator<Tuple<MdeBelegPosition, decimal?>>
    {
        #region Validate

        /// <summary>
        /// Validate-Methode für einen Mengen-Input
        /// </summary>
        /// <param name="mdeBuilder">Belegbuilder mit FA-Beleg und Einstellungen zur Mengenprüfung</param>
        /// <param name="items">Tupel aus Position mit MdeBelegPosition und angegebener Menge</param>
        /// <returns>ValidationMessage mit Info über evetuelle Warning oder Error</returns>
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, decimal?> items)
        {
            // Synchronous check returned as a completed task.
            return Task.FromResult(ValidateIntern(mdeBuilder, items));
        }

        #endregion

        #region Validaors

        /// <summary>
        /// Validate Method - wrapper for all other validate methods
        /// </summary>
        /// <param name="mdeBuilder">MdeBuilder</param>
        /// <param name="items">Tupel aus Position und angegebener Menge</param>
        /// <returns>ValidationMessage</returns>
        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, decimal?> items)
        {
            if (mdeBuilder.FaBeleg == null)
                return new ValidationMessage(ValidationMessageType.None);

            //Check Menge ggü. dem FA-Beleg
            var ppsMode = mdeBuilder.MdeBelegart.GetProperty<short>(10006);
            // Setting 10006 uses the same scale: 0 off, 1 warn, otherwise block.
            if (ppsMode == 0)
                return new ValidationMessage(ValidationMessageType.None);

            var faBeleg = mdeBuilder.FaBeleg;

            // All order positions with the same article number and variant are summed, so a
            // material split over several positions is checked against their combined rest.
            var faBelPos = faBeleg.Positions.Where(p => p.RessourceNummer == items.Item1.Artikelnummer
                                                    && p.AuspraegungID == items.Item1.AuspraegungID);

            // An article that is not on the order passes unchecked.
            if (!faBelPos.Any())
                return new ValidationMessage(ValidationMessageType.None);

            // Null planned or booked values count as 0; for example positions with (10 - 4) and (5
            // - 0) give a rest of 11.
            var ppsRestmenge = faBelPos.Sum(a => a.Fertigungmenge.GetValueOrDefault() - a.Istmenge.GetValueOrDefault());
            // The clamp is applied to the sum, not to each position, so one over-booked position
            // lowers the rest of the others.
            if (ppsRestmenge < 0)
                ppsRestmenge = 0;

            string invalidMessage = null;
            if (items.Item2.GetValueOrDefault() > ppsRestmenge)
            {
                var firstFaBelPos = faBelPos.FirstOrDefault();
                // The decimal places for the message come from the first matching position; 2 is
                // only a fallback and is not reached once the Any check has passed.
                int nks = firstFaBelPos != null ? firstFaBelPos.MengeNKS.GetValueOrDefault() : 2;
                invalidMessage = string.Format(AppResources.ErrorMengeIsGreaterThanRestMengePpsRm, Math.Round(ppsRestmenge, nks));
            }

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
