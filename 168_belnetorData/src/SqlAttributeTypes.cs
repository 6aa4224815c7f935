/*
 * Attributes that map entities to SQL: a table name with an optional user-field class name, plus
 * ignored, key and column-name markers on properties.
 */
using System;

namespace belnetor.Data;
[AttributeUsage(AttributeTargets.Class)]
public class SqlTableInstructionAttribute
    : Attribute
{
    public SqlTableInstructionAttribute(string tableName)
    {
        TableName = tableName;
    }


    public string TableName { get; init; }
    public string UserFieldsClassName { get; init; }

    public SqlTableInstructionAttribute(string tableName, string userFieldsClassName) : this(tableName)
    {
        UserFieldsClassName = userFieldsClassName;
    }
}

/// <summary>
/// Properties with this attribute are left out of the column lists the SQL builder generates.
/// </summary>
[AttributeUsage(AttributeTargets.Property)]
public class SqlIgnorePropertyAttribute
    : Attribute
{
}

/// <summary>
/// Marks key properties; a type with none makes GetKeyProperties throw.
/// </summary>
[AttributeUsage(AttributeTargets.Property)]
public class KeyAttribute
    : Attribute
{
}

[AttributeUsage(AttributeTargets.Property)]
public class SqlColumnNamePropertyAttribute
    : Attribute
{
    private readonly string _columnName;

    public SqlColumnNamePropertyAttribute(string columnName)
    {
        _columnName = columnName;
    }

    public virtual string ColumnName { get { return _columnName; } }

}
