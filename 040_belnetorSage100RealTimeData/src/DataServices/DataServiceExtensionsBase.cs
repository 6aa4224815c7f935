/*
 * Base for data-service extension classes that holds a free-form Tag string and a ParameterBag,
 * which is created the first time Bag is read.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Data.Attributes;
using Renlarex.OfficeLine.Wawi.Tools.CompInteractionModel;
using Renlarex.OfficeLine.Wawi.Tools.CompInteractionModel.Containers;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Rule.MethodExecutor;
using Renlarex.OfficeLine.Shared.RealTimeData.Rule.MethodExecutor;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.Data;
using Renlarex.Shared.Data.BuilderRule;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.RealTimeData.Helper;

namespace belnetor.Sage100.RealTimeData.DataServices
{
    /// <summary>
    /// Basis für alle Data-Service-Extension-Klassen
    /// </summary>
    public abstract class DataServiceExtensionsBase
    {
        private ParameterBag _bag;
        public ParameterBag Bag
        {
            get
            {
                // The bag is created once and then reused, so values put into Bag last as long as
                // the extension object. There is no setter, so subclasses never see a null bag.
                if (_bag == null)
                {
                    _bag = new ParameterBag();
                }

                return _bag;
            }
        }
        public string Tag { get; set; }
    }
}
