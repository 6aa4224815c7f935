// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.IVBelegePositionenSerienNrSet: the counted serial numbers of a count-list line; AddNew adds a row saved with the line.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class IVBelegePositionenSerienNrSet : List<IVBelegePositionenSerienNrItem>
    {
        private readonly IVBelegePositionenItem _parent;
        internal IVBelegePositionenSerienNrSet(IVBelegePositionenItem parent) { _parent = parent; }

        public IVBelegePositionenSerienNrItem AddNew()
        {
            var item = _parent.Device == null ? new IVBelegePositionenSerienNrItem()
                : _parent.RelatedTable<IVBelegePositionenSerienNrItem>("KHKIVBelegePositionenSerienNr", "Seriennummer").Create(_parent.Mandant, _parent.ZaehllisteID, _parent.Position);
            Add(item);
            return item;
        }
    }
}
