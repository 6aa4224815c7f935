/*
 * Checks that a position's base quantity fits the chosen batch's stock, allowing for reservations.
 * A ReservierungHepler is initialised for the builder and position, and its Mode picks the path.
 * Without reservations, the batch stock is the limit. Otherwise, the limit is the stock recorded
 * on a matching reservation minus the reserved amount. Only positions with free batch choice on
 * documents whose current stock effect is zero or negative can fail.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class ChargeBestandValidator :
        IAsyncValidator<Tuple<MdeBelegPosition, ChargeBestandItem, decimal>>
    {
        public async Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, ChargeBestandItem, decimal> item)
        {
            return await ValidateIntern(mdeBuilder, item);
        }

        private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, Tuple<MdeBelegPosition, ChargeBestandItem, decimal> item)
        {
            // new Charge
            if (item.Item2.NewItem)
                return new ValidationMessage(ValidationMessageType.Ok);

            var mdePos = item.Item1;
            var charge = item.Item2;

            decimal? mengeBasis = mdePos.MengeBasis;

            var resHelper = new ReservierungHepler(mdeBuilder, mdePos);
            // Init must complete before Mode and Reservierungen are read.
            await resHelper.Init();

            // if no real reservierung exists
            if (resHelper.Mode == ReservierungHepler.HelperMode.NoReservierung)
            {
                // Example: a base quantity of 12 against a batch stock of 10 gives an error, while
                // a null base quantity compares false and passes.
                if (mdePos.Chargenpflicht == (short)ArtikelposChargenpflichtEnum.FreieWahl && mdeBuilder.CurrentBestandsWirkung <= 0 &&
                    mengeBasis > charge.Bestand)
                {
                    return new ValidationMessage(ValidationMessageType.Error, AppResources.ErrorMengeGreaterThanChargenBestand);
                }

                return new ValidationMessage(ValidationMessageType.Ok);
            }

            if (mdePos.Chargenpflicht == (short)ArtikelposChargenpflichtEnum.FreieWahl && mdeBuilder.CurrentBestandsWirkung <= 0)
            {
                // Batch numbers match case-insensitively, and each reservation adds its base
                // quantity times its effect, with a missing effect counting as zero.
                decimal? mengeRsv = resHelper.Reservierungen.Where(a => a.Charge.ToLower() == charge.Charge.ToLower())
                    .Sum(a => a.MengeBasis * (decimal)a.ReservierungWirkung.GetValueOrDefault());

                decimal? realBestand = resHelper.Reservierungen.Find(a => a.Charge.ToLower() == charge.Charge.ToLower())?.BestandBasis;

                // If no matching reservation carries a stock value, the check passes. Example:
                // with stock 20 and 8 reserved, a quantity of 15 exceeds the free 12.
                if (realBestand.HasValue && mengeBasis > (realBestand.GetValueOrDefault() - mengeRsv))
                {
                    // Only an own reservation with a positive reserved amount and a quantity below
                    // total stock lets the user confirm; in every other case the same text becomes
                    // an error.
                    if (resHelper.Mode == ReservierungHepler.HelperMode.EigeneReservierung &&
                        mengeRsv > 0 &&
                        mengeBasis < realBestand)
                    {
                        return new ValidationMessage(
                                    ValidationMessageType.Confirmation,
                                    string.Format(AppResources.ErrorMengeGreaterThanBestandReservierung, realBestand - mengeRsv) + "\n" + AppResources.ConfirmationContinue);
                    }

                    return new ValidationMessage(ValidationMessageType.Error, string.Format(AppResources.ErrorMengeGreaterThanBestandReservierung, realBestand - mengeRsv));
                }
            }

            return new ValidationMessage(ValidationMessageType.Ok);
        }
    }
}
