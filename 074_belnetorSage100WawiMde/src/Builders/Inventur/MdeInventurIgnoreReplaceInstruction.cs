/*
 * Carries three settable values: a replacement position item, a replacement quantity item, and a
 * flag marking the entry as ignored.
 */
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Shared;

namespace belnetor.Sage100.Wawi.Mde.Builders.Inventur
{
    public class MdeInventurIgnoreReplaceInstruction
    {
        public IVBelegePositionenItem ReplaceIVPos { get; set; }
        public MengePositionItem ReplaceMengePositionItem { get; set; }
        public bool Ignore { get; set; }
    }
}
