// Stand-in for the Renlarex host: the kind of a disposition planning stack (Renlarex.OfficeLine.Wawi.Tools.DispositionStapeltyp),
// stored as the number in ELBELORDispoStapel.Stapeltyp; 101 only casts numbers to it.
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum DispositionStapeltyp : short
    {
        Standard = 0
    }
}
