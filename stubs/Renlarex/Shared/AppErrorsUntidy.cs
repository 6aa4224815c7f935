// Stand-in for the Renlarex host: the messages of an ApplicationStateInfo as a container child ("Errors").
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Shared
{
    public class AppErrorsUntidy : List<AppErrorUntidy>
    {
    }
}
