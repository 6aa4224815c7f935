/*
 * Checks that a production order position of resource type AG has a RessourceNummer and then asks
 * the builder's _faBelegService whether its work step and workplace are active, returning that
 * task directly. It works only with an MdeBuilderPpsZeit builder.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class FaBelegPositionArbeitsgangArbeitsplatzValidator :
        IAsyncValidator<FaBelegPositionItem>
    {
        #region Public-Methods

        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, FaBelegPositionItem item)
        {
            return ValidateIntern(mdeBuilder, item);
        }

        #endregion

        #region Private-Methods

        private Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, FaBelegPositionItem item)
        {
            // null-check
            if(item == null)
                return Task.FromResult(new ValidationMessage(ValidationMessageType.Ok));

            // A null item has already passed above, so a wrong builder type throws only for real
            // items.
            var zeitMdeBuilder = mdeBuilder as MdeBuilderPpsZeit ??
                                 throw new InvalidOperationException("designed for ZeitErfassung");

            // only check if ressourceType "Arbeitsgang"
            if (item.RessourceTyp != "AG")
                return Task.FromResult(new ValidationMessage(ValidationMessageType.Ok));

            // Assert, that the ressoruceNummer has a value
            if (string.IsNullOrWhiteSpace(item.RessourceNummer))
            {
                return Task.FromResult(
                    new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorArbeitsGangNotDefined));
            }

            // The outcome, including its message type, comes entirely from IsAgApActive with
            // RessourceNummer and RessourceNummerAg.
            return zeitMdeBuilder._faBelegService.IsAgApActive(item.RessourceNummer, item.RessourceNummerAg);
        }

        #endregion
    }
}
