/*
 * Enforces the document type's MaxAnzahlPositionen limit when a position is checked. A position
 * already in the flattened position list passes, so re-checking an existing position never trips
 * the limit. Otherwise the number of counted positions is compared with the limit.
 */
using System.Linq;
using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.Validators
{
    public class MdeBelPosMaxAnzahlValidator : IAsyncValidator<MdeBelegPosition>
    {
        public Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition pos)
        {
            return Task.FromResult(ValidateIntern(mdeBuilder, pos));
        }

        private ValidationMessage ValidateIntern(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition pos)
        {
            // A limit of zero or less means there is no limit.
            if (mdeBuilder.MdeBelegart.MaxAnzahlPositionen <= 0)
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            if (mdeBuilder.MdeBeleg.PositionenFlattern().Contains(pos))
                return new ValidationMessage(ValidationMessageType.SUCCESS);

            // Counts only positions whose type is in PosTypesArtVeInv and whose MdeBelPosStID is
            // null or 0. For example, limit 3 with 3 such positions rejects the new one, while 2
            // lets it in.
            if (mdeBuilder.MdeBelegart.MaxAnzahlPositionen <=
                mdeBuilder.MdeBeleg.PositionenFlattern().Count(a =>
                    Constants.PosTypesArtVeInv.Contains(a.PosType) && a.MdeBelPosStID.GetValueOrDefault() == 0))
                return new ValidationMessage(ValidationMessageType.ERROR,
                    AppResources.ErrorMaxAnzahlPositionen + " " + AppResources.CaptionSaveNeeded);

            return new ValidationMessage(ValidationMessageType.SUCCESS);
        }
    }
}
