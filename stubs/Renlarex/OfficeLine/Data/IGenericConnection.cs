// Stand-in for the Renlarex host interface Renlarex.OfficeLine.Data.IGenericConnection: the company connection
// (GenericConnection) as 015 holds it, with the members it calls.
namespace Renlarex.OfficeLine.Data
{
    public interface IGenericConnection
    {
        IGenericRecordset OpenRecordset(string sql);
        int ExecuteNonQuery(string sql);
    }
}
