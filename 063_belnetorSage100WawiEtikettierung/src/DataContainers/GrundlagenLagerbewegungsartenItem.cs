/*
 * Describes one stock movement type for a Mandant as keyed values: the Bewegungsart code, its name
 * and two int fields starting with Mit. Instances fill the Lagerbewegungsarten set of
 * GrundlagenItem.
 */
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class GrundlagenLagerbewegungsartenItem : DataContainer
    {
        public GrundlagenLagerbewegungsartenItem()
        {
        }
        
        public GrundlagenLagerbewegungsartenItem(IDataContainerElement dc) : base(dc)
        {
        }
        
        public int Mandant
        {
            get => GetValue<int>(nameof(Mandant));
            set => this["Mandant"] = value;
        }
        public string Bewegungsart
        {
            get => GetValue<string>(nameof(Bewegungsart));
            set => this["Bewegungsart"] = value;
        }
        public string Bezeichnung
        {
            get => GetValue<string>(nameof(Bezeichnung));
            set => this["Bezeichnung"] = value;
        }

        /// <summary>
        /// Like the document type item, these Mit fields are ints whose values this class does not
        /// interpret.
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
    }
}
