/*
 * Checks whether a serial number quantity fits the stock left after reservations. New serial
 * numbers, and positions whose reservation helper reports Ignore mode, pass at once. The stock
 * check runs only for positions with Nachweispflicht 3 on a builder whose CurrentBestandsWirkung
 * is not positive.
 */
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Item;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class SeriennummerBestandValidator : IAsyncValidator<System.Tuple<MdeBelegPosition, SeriennummerItem, decimal>>
    {     
        public async Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, System.Tuple<MdeBelegPosition, SeriennummerItem, decimal> item)
        { 
            return await ValidateIntern(mdeBuilder, item);
        }

        private async Task<ValidationMessage> ValidateIntern(MdeBelegBuilderBase mdeBuilder, System.Tuple<MdeBelegPosition, SeriennummerItem, decimal> item)
        {
            if (item.Item2.NewItem)
                return new(ValidationMessageType.Valid);

            var mdePos = item.Item1;
            var resHelper = new ReservierungHepler(mdeBuilder, mdePos);
            await resHelper.Init();
            if (resHelper.Mode == ReservierungMode.Ignore)
                return new(ValidationMessageType.Valid);

            var seriennummer = item.Item2;
            var mengeBasis = item.Item3;

            if (mdePos.Nachweispflicht == 3 && !(mdeBuilder.CurrentBestandsWirkung > 0))
            {
                // The reserved quantity is the sum of MengeBasis times ReservierungWirkung over
                // all reservations for this serial, compared case-insensitively. The stock comes
                // from the first matching reservation, so a serial without any reservation entry
                // yields null and passes.
                var mengeRsv = resHelper.Reservierungen.Where(a => a.Seriennummer.ToLower() == seriennummer.Seriennummer.ToLower()).Sum(a => a.MengeBasis * a.ReservierungWirkung);
                var realBestand = resHelper.Reservierungen.Find(a => a.Seriennummer.ToLower() == seriennummer.Seriennummer.ToLower())?.BestandBasis;

                if (realBestand is not null && mengeBasis > (realBestand - mengeRsv))
                {
                    // For example, with stock 10, reserved 4 and requested 7, the request exceeds
                    // the free 6. In Warning mode, with 4 reserved and 7 below 10, the user may
                    // confirm. A request of 11 is an error.
                    if (resHelper.Mode == ReservierungMode.Warning && mengeRsv > 0 && mengeBasis < realBestand)
                        return new(ValidationMessageType.Confirm, string.Format(AppResources.ErrorMengeGreaterThanBestandReservierung, realBestand - mengeRsv) + "\n" + AppResources.ConfirmationContinue);


                    return new(ValidationMessageType.Error, string.Format(AppResources.ErrorMengeGreaterThanBestandReservierung, realBestand - mengeRsv));
                }
            }
            
            

            return new(ValidationMessageType.Valid);
        }
    }
}
