// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.Customizing.GarritixHandlerAttribute: an assembly
// names its GARRITIX handler class (an IGarritixCallback) to the host.
using System;

namespace Renlarex.OfficeLine.Shared.Customizing
{
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public class GarritixHandlerAttribute : Attribute
    {
        public GarritixHandlerAttribute(Type handlerType) { HandlerType = handlerType; }

        public Type HandlerType { get; }
    }
}
