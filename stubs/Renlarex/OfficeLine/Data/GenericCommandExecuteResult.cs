// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.GenericCommandExecuteResult: the outcome of
// GenericConnection.TryExecuteNonQuery (succeeded or not, rows affected, the error).
using System;

namespace Renlarex.OfficeLine.Data
{
    public class GenericCommandExecuteResult
    {
        public GenericCommandExecuteResult(bool succeeded, int itemsAffected, Exception error)
        {
            State = new ExecuteState { IsSucceeded = succeeded, ItemsAffected = itemsAffected, Error = error };
        }

        public ExecuteState State { get; }

        public class ExecuteState
        {
            public bool IsSucceeded { get; internal set; }
            public int ItemsAffected { get; internal set; }
            public Exception Error { get; internal set; }
        }
    }
}
