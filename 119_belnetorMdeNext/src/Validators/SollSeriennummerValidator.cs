/*
 * Checks a scanned serial number against the serial numbers of the position's Soll position,
 * following the document type's SollSeriennummernModus.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System.Linq;

namespace belnetor.Mde.Next.Validators
{
    public class SollSeriennummerValidator : IAsyncValidator<System.Tuple<MdeBelegPosition, SeriennummerItem>>
    {       
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, System.Tuple<MdeBelegPosition, SeriennummerItem> item)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, item.Item1, item.Item2));
        }

        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos, SeriennummerItem serieNr)
        {
            // Without matching mode, or without a Soll position, there is nothing to compare and
            // the serial passes.
            if (mdeBuilder.MdeBelegart.SollSeriennummernModus == enSollSeriennummernModus.KeinAbgleich)
                return new(ValidationMessageType.Valid);

            else if (mdePos.SollBelegPosition == null)
                return new(ValidationMessageType.Valid);

            else
            {
                var sollPosSerien = mdePos.SollBelegPosition.Referenzen.SelectMany(a => a.Serien);
                // Serials from all references of the Soll position are pooled. An empty pool
                // accepts any serial; otherwise the match ignores case, so "ab12" matches "AB12".
                if (!sollPosSerien.Any() || sollPosSerien.Any(a => a.Seriennummer.ToLower() == serieNr.Seriennummer.ToLower()))
                    return new(ValidationMessageType.Valid);

                var message = string.Format(AppResources.ErrorSerienNrNotInSollSeriennummern, serieNr.Seriennummer, string.Join(", ", sollPosSerien.Select(a => a.Seriennummer)));
                // In SollWarnung mode the mismatch becomes a confirmation listing the expected
                // serials; in every other mode that reaches this point it is an error.
                if (mdeBuilder.MdeBelegart.SollSeriennummernModus == enSollSeriennummernModus.SollWarnung)
                    return new(ValidationMessageType.Confirm, message + "\n" + AppResources.ConfirmationContinue);

                return new(ValidationMessageType.Error, message);
            }
        }

    }
}
