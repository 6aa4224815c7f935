// Stand-in for the Renlarex host: one record of the company database read by column name
// (Renlarex.OfficeLine.Data.IGenericRecord); readers and record sets are records.
using System;

namespace Renlarex.OfficeLine.Data
{
    public interface IGenericRecord
    {
        string GetString(string name);
        short GetInt16(string name);
        int GetInt32(string name);
        decimal GetDecimal(string name);
        double GetDouble(string name);
        DateTime GetDateTime(string name);
        bool GetBoolean(string name);
        /// <summary>A smallint flag of the ERP (-1/0) as Boolean.</summary>
        bool GetDBBoolean(string name);
        DateTime? GetNullableDateTime(string name);
        decimal? GetNullableDecimal(string name);
        // read by the MDE back end (015)
        long GetInt64(string name);
        int? GetNullableInt32(string name);
        bool? GetNullableDBBoolean(string name);
        bool IsDBNull(string name);
        /// <summary>The raw value of a column (125 reads its staging rows through the record).</summary>
        object GetValue(string name);
    }
}
