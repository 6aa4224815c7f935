// Stand-in for the Renlarex host: a list of data containers (a child table of a RealTimeData container).
using System.Collections.Generic;

namespace Renlarex.Core.Data
{
    public class DataContainerSet : List<DataContainer>
    {
    }

<<<<<<< HEAD
    /// <summary>A typed child table: containers of one kind.</summary>
=======
    /// <summary>A child table of typed containers.</summary>
>>>>>>> main
    public class DataContainerSet<T> : List<T> where T : DataContainer
    {
    }
}
