using System;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// Maps a property onto a column of another name in the statements SqlBuilder generates.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class SqlColumnNamePropertyAttribute : Attribute
    {
        public SqlColumnNamePropertyAttribute(string columnName)
        {
            ColumnName = columnName;
        }

        public virtual string ColumnName { get; }
    }
}
