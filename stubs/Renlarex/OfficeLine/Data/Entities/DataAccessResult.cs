// Stand-in for the Renlarex host: the result of EntityItem.TrySave (Renlarex.OfficeLine.Data.Entities.DataAccessResult).
using System;

namespace Renlarex.OfficeLine.Data.Entities
{
    public class DataAccessResult
    {
        public int ItemsAffected { get; set; }
        public bool IsSucceeded { get; set; }
        public DataAccessReasonForFailure ReasonForFailure { get; set; }
        public Exception ExceptionOccurred { get; set; }
    }
}
