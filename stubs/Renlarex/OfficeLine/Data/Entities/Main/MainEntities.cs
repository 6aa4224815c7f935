// Stand-in for the Renlarex host: the entity layer of the company database (GenericDevice.Entities): one
// EntityTable per table the code reads, with the host's key order of its GetItem.
using Renlarex.OfficeLine.Data;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class MainEntities
    {
        public MainEntities(GenericDevice device)
        {
            VKBelege = new EntityTable<VKBelegeItem>(device, "KHKVKBelege", "BelID", "Mandant");
            EKBelege = new EntityTable<EKBelegeItem>(device, "KHKEKBelege", "Mandant", "BelID");
            VKBelegarten = new EntityTable<VKBelegartenItem>(device, "KHKVKBelegarten", "Kennzeichen");
            EKBelegarten = new EntityTable<EKBelegartenItem>(device, "KHKEKBelegarten", "Kennzeichen");
        }

        public EntityTable<VKBelegeItem> VKBelege { get; }
        public EntityTable<EKBelegeItem> EKBelege { get; }
        public EntityTable<VKBelegartenItem> VKBelegarten { get; }
        public EntityTable<EKBelegartenItem> EKBelegarten { get; }
    }
}
