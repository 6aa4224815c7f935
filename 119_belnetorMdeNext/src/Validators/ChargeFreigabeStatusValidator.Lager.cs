/*
 * Decides whether a batch's release status is allowed by the document type. New batches pass, and
 * so does any batch when the document type's FreigabeStatusZulaessigModus is zero. Otherwise
 * FreigabeStatusAllowed tests the status against that value as a bit mask. A rejected batch yields
 * an error naming its status, and for a Gesperrt batch the block reason from ChargenService is
 * attached when it has text.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;

namespace belnetor.Mde.Next.Validators
{
    public class ChargeFreigabeStatusValidator :
        IAsyncValidator<Tuple<ArtikelItem, ChargeBestandItem>>
    {
        public async Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<ArtikelItem, ChargeBestandItem> item)
        {
            return await ValidateIntern(mdeBuilder, item.Item2);
        }

        private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, ChargeBestandItem charge)
        {
            ValidationMessage validationMsg;

            if (charge.NewItem) // newItem, with no real values
            {
                validationMsg = new ValidationMessage(ValidationMessageType.Ok);
            }
            else if (mdeBuilder.MdeBelegart.FreigabeStatusZulaessigModus == 0) // no validation configurated
            {
                validationMsg = new ValidationMessage(ValidationMessageType.Ok);
            }
            else if (FreigabeStatusAllowed((FreigabeStatus)charge.Freigabestatus.GetValueOrDefault(), mdeBuilder.MdeBelegart.FreigabeStatusZulaessigModus))
            {
                validationMsg = new ValidationMessage(ValidationMessageType.Ok);
            }
            else
            {
                // A null status is read as 0 here, in the mask test and in the message. Only this
                // status triggers a service call, so other rejections return without awaiting
                // anything.
                if (charge.Freigabestatus.GetValueOrDefault() == (short)FreigabeStatus.Gesperrt)  // spezial case for gesperrt
                {
                    var cService = new ChargenService();
                    // The lookup uses the batch's Artikel, AuspraegungId and Charge values.
                    SperrgrundItem sperrgrund = await cService.GetSperrgrund(charge.Artikel, charge.AuspraegungId, charge.Charge);
                    // A null result or a blank description falls back to the message without a
                    // reason.
                    if (sperrgrund != null && string.IsNullOrWhiteSpace(sperrgrund.Bezeichnung) == false)
                    {
                        validationMsg = new ValidationMessage(
                                                ValidationMessageType.Error,
                                                string.Format(AppResources.ErrorFreigabeStatusNichtZulaessig, (FreigabeStatus)charge.Freigabestatus.GetValueOrDefault()),
                                                sperrgrund.Bezeichnung);
                    }
                    else
                    {
                        validationMsg = new ValidationMessage(
                                                ValidationMessageType.Error,
                                                string.Format(AppResources.ErrorFreigabeStatusNichtZulaessig, (FreigabeStatus)charge.Freigabestatus.GetValueOrDefault()));
                    }
                }
                else
                {
                    validationMsg = new ValidationMessage(
                                            ValidationMessageType.Error,
                                            string.Format(AppResources.ErrorFreigabeStatusNichtZulaessig, (FreigabeStatus)charge.Freigabestatus.GetValueOrDefault()));
                }
            }

            return validationMsg;
        }

        /// <summary>
        /// Each status maps to one bit of the mode: Free to 1, Locked to 2, Sample to 4 and Shop to
        /// 8. Example: mode 5 allows Free and Sample but rejects Locked and Shop. NotAssigned and
        /// any unlisted value are never allowed, whatever the mode.
        /// </summary>
        private bool FreigabeStatusAllowed(FreigabeStatus freigabeStatus, short freigabeStatusZulaessigModus)
        {
            // Bit0 = Frei, Bit1 = Gesperrt, Bit2 = Stichprobenkontrolle, Bit3 = Home/Shop
            switch (freigabeStatus)
            {
                case FreigabeStatus.NotAssigned:
                    return false;

                case FreigabeStatus.Locked:
                    return (freigabeStatusZulaessigModus & 2) == 2;

                case FreigabeStatus.Free:
                    return (freigabeStatusZulaessigModus & 1) == 1;

                case FreigabeStatus.Sample:
                    return (freigabeStatusZulaessigModus & 4) == 4;

                case FreigabeStatus.Shop:
                    return (freigabeStatusZulaessigModus & 8) == 8;

                default:
                    return false;
            }
        }
    }
}
