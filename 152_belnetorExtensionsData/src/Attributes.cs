/*
 * Declares the attributes the SQL helpers look for: a class-level table name with an optional
 * user-fields class name, a [Key] marker for the properties that form key WHERE clauses, and
 * property markers for ignoring a property or naming its column.
 */
using System;

namespace belnetor.Extensions.Data
{
    [AttributeUsage(AttributeTargets.Class)]
    public class SqlTableInstructionAttribute : Attribute
    {
        private readonly string _tableName;
        private readonly string _userFieldsClassName;

        public string TableName => _tableName;

        public string UserFieldsClassName => _userFieldsClassName;

        /// <summary>
        /// With this constructor UserFieldsClassName stays null.
        /// </summary>
        public SqlTableInstructionAttribute(string tableName)
        {
            _tableName = tableName;
        }

        public SqlTableInstructionAttribute(string tableName, string userFieldsClassName) : this(tableName)
        {
            _userFieldsClassName = userFieldsClassName;
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class SqlIgnorePropertyAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class KeyAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class SqlColumnNamePropertyAttribute : Attribute
    {
        private readonly string _columnName;

        public SqlColumnNamePropertyAttribute(string columnName)
        {
            _columnName = columnName;
        }

        public virtual string ColumnName => _columnName;
    }
}
