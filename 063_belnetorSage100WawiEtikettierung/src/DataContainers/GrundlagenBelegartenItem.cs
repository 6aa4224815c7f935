/*
 * Describes one document type for a Mandant as keyed values: its Kennzeichen, a name and three int
 * fields whose names start with Mit. Instances are the element type of the BelegartenEK and
 * BelegartenVK sets in GrundlagenItem.
 */
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class GrundlagenBelegartenItem : DataContainer
    {
        public GrundlagenBelegartenItem()
        {
        }
        
        public GrundlagenBelegartenItem(IDataContainerElement dc) : base(dc)
        {
        }

        public int Mandant
        {
            get => GetValue<int>(nameof(Mandant));
            set => this["Mandant"] = value;
        }

        public string Kennzeichen
        {
            get => GetValue<string>(nameof(Kennzeichen));
            set => this["Kennzeichen"] = value;
        }
        
        public string Bezeichnung
        {
            get => GetValue<string>(nameof(Bezeichnung));
            set => this["Bezeichnung"] = value;
        }
        
        /// <summary>
        /// The three Mit fields are ints, not bools, and the code here assigns no meaning to their
        /// values, so callers decide how a number is read.
        /// </summary>
        public int MitEtikettierung
        {
            get => GetValue<int>(nameof(MitEtikettierung));
            set => this["MitEtikettierung"] = value;
        }
        
        public int MitEtikettierungRFID
        {
            get => GetValue<int>(nameof(MitEtikettierungRFID));
            set => this["MitEtikettierungRFID"] = value;
        }

        public int MitPostetikett
        {
            get => GetValue<int>(nameof(MitPostetikett));
            set => this["MitPostetikett"] = value;
        }
    }
}
