// Stand-in for the Renlarex host: one record of RealTimeData data (Renlarex.Core.Data.IDataContainerElement): its named
// field values, key and uuid; a typed container is made from it (DataContainer(IDataContainerElement)).
using System.Collections.Generic;

namespace Renlarex.Core.Data
{
    public interface IDataContainerElement
    {
        IEnumerable<KeyValuePair<string, object>> FieldEntries { get; }
        string KeyValue { get; }
        string UuidValue { get; }
    }
}
