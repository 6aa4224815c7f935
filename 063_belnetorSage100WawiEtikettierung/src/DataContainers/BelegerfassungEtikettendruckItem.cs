/*
 * Carries one label print job as a keyed container: the user, the job and connection ids, and a
 * cancel flag with its message. It also holds two child sets of position items, each stored under
 * its property name. An instance made by the parameterless constructor starts with both sets
 * empty; the element-based constructor creates no sets itself.
 */
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class BelegerfassungEtikettendruckItem : DataContainer
    {
        public BelegerfassungEtikettendruckItem()
        {
            BelegerfassungEtikettendruckPositionen = new DataContainerSet<BelegerfassungEtikettendruckPositionItem>();
            BelegerfassungEtikettendruckPositionenConfig = new DataContainerSet<BelegerfassungEtikettendruckPositionItem>();        
        }
        
        public BelegerfassungEtikettendruckItem(IDataContainerElement dc) : base(dc)
        {
        }
        
        /// <summary>
        /// Stored under the key "Username" with a lower-case n, unlike the position item's
        /// "UserName", so code that reads this field by key must use that spelling.
        /// </summary>
        public string UserName
        {
            get => GetValue<string>("Username");
            set => this["Username"] = value;
        }

        public int DruckjobId
        {
            get => GetValue<int>("DruckjobId");
            set => this["DruckjobId"] = value;
        }
        
        public int ConnId
        {
            get => GetValue<int>("ConnId");
            set => this["ConnId"] = value;
        }
        
        public bool Canceled
        {
            get => GetValue<bool>("Canceled");
            set => this["Canceled"] = value;
        }
        
        public string CanceledMessage
        {
            get => GetValue<string>("CanceledMessage");
            set => this["CanceledMessage"] = value;
        }

        public DataContainerSet<BelegerfassungEtikettendruckPositionItem> BelegerfassungEtikettendruckPositionen
        {
            get => GetChild<DataContainerSet<BelegerfassungEtikettendruckPositionItem>>(nameof(BelegerfassungEtikettendruckPositionen));
            set => SetChild(value, nameof(BelegerfassungEtikettendruckPositionen));
        }
        
        /// <summary>
        /// Same item type as the set above but a separate child entry, so the two lists are held
        /// apart under different keys.
        /// </summary>
        public DataContainerSet<BelegerfassungEtikettendruckPositionItem> BelegerfassungEtikettendruckPositionenConfig
        {
            get => GetChild<DataContainerSet<BelegerfassungEtikettendruckPositionItem>>(nameof(BelegerfassungEtikettendruckPositionenConfig));
            set => SetChild(value, nameof(BelegerfassungEtikettendruckPositionenConfig));
        }
    }
}
