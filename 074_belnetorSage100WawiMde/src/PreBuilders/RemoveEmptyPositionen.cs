/*
 * Removes article positions (type Artikel or integer type value 3001) whose MengeBasis is zero
 * from the prepared document. It does nothing if the builder allows zero quantities, or if the
 * document type's command parameter IstKorrekturBuchung converts to true.
 */
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using Renlarex.Core.Tools;
using belnetor.Shared.FromSage;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    public class RemoveEmptyPositionen : IPreBuilder
    {
        /// <summary>
        /// Entfernen der Null-Vorbelegung, wenn "IstKorrekturBuchung" nicht aktiv ist.
        /// </summary>
        /// <param name="mdeBuilder">Beleg-Builder</param>
        public void Process(MdeBuildBase mdeBuilder)
        {
            if (mdeBuilder.IsNullMengeAllowed)
                return;

            if (mdeBuilder.MdeBelegart.Command.GetParameter("IstKorrekturBuchung").ToBoolean())
                return;

            // The loop counts down from the last index, so RemoveAt never shifts a position that
            // is still unchecked; counting upwards would skip the element after each removal.
            for (var posIndex = mdeBuilder.VorbereiteterBeleg.Positionen.Count - 1; posIndex >= 0; posIndex--)
                if ((mdeBuilder.VorbereiteterBeleg.Positionen[posIndex].PosType == MdePositionsType.Artikel ||
                     (int) mdeBuilder.VorbereiteterBeleg.Positionen[posIndex].PosType == 3001) &&
                    mdeBuilder.VorbereiteterBeleg.Positionen[posIndex].MengeBasis == 0)
                    mdeBuilder.VorbereiteterBeleg.Positionen.RemoveAt(posIndex);
        }
    }
}
