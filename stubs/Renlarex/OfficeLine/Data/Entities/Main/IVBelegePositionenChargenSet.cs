// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.IVBelegePositionenChargenSet: the counted batches of a count-list line; AddNew adds a row saved with the line.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class IVBelegePositionenChargenSet : List<IVBelegePositionenChargenItem>
    {
        private readonly IVBelegePositionenItem _parent;
        internal IVBelegePositionenChargenSet(IVBelegePositionenItem parent) { _parent = parent; }

        public IVBelegePositionenChargenItem AddNew()
        {
            var item = _parent.Device == null ? new IVBelegePositionenChargenItem()
                : _parent.RelatedTable<IVBelegePositionenChargenItem>("KHKIVBelegePositionenChargen", "Charge").Create(_parent.Mandant, _parent.ZaehllisteID, _parent.Position);
            Add(item);
            return item;
        }
    }
}
