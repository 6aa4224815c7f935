/*
 * Fails a position of type ZIELPLATZ whose Lagerplatz is null. Every other position passes, and
 * the builder argument is not used.
 */
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class MdeBelPosLagerplatzNotNullValidator : IAsyncValidator<MdeBelegPosition>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition pos)
        {
            return Task.FromResult(ValidateIntern(pos));
        }

        ValidationMessage ValidateIntern(MdeBelegPosition pos)
        {
            //If is ZielLagerplatz and Lagerplantz is null, return ERROR

            if (pos.PosType == MdePositionsType.ZIELPLATZ &&
                pos.Lagerplatz == null)
                return new ValidationMessage(ValidationMessageType.ERROR,
                    string.Format(AppResources.LagerplatzNotInitialized));

            // Positions of other types pass even when they have no place.
            return new ValidationMessage(ValidationMessageType.SUCCESS);
        }
    }
}
