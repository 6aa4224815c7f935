/*
 * Builds SQL insert, update, select and SQLite-style upsert text from an object's public
 * properties, using attributes to drop properties or map them to other column names. Each template
 * lists the properties from SqlProperties and, for entities that carry user-defined fields,
 * appends the matching lists from UserDefinedFieldsProvider. Column lists and parameter lists come
 * from separate calls that each sort by property name, so their positions line up. Insert, update
 * and select strings can be read from a shared cache keyed by type and table name.
 */
using belnetor.Extensions.Data.FromSage;
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Reflection;

namespace belnetor.Extensions.Data
{
    public static class SqlBuilder
    {
        /// <summary>
        /// Shared by every call; entries are keyed by a Type plus the table name with an "_Insert",
        /// "_Update" or "_Select" suffix.
        /// </summary>
        private static readonly SqlBuilderCache _cache = new SqlBuilderCache();

        /// <summary>
        /// Takes the runtime type's public properties, drops those marked SqlIgnoreProperty and
        /// those named in the comma-separated list (trimmed, case-insensitive), and sorts the rest
        /// by name. Example: "Id, name" removes Id and Name.
        /// </summary>
        private static PropertyInfo[] SqlProperties(Type type, string ignoreProperties)
        {
            string[] ignore = new string[0];
            if (ignoreProperties != null)
                ignore = ignoreProperties.Split(',').Select(f => f.Trim().ToLower()).ToArray();
            return type.GetProperties().Where(f => !Attribute.IsDefined(f, typeof(SqlIgnorePropertyAttribute)) &&
                        !ignore.Contains(f.Name.ToLower())).OrderBy(p => p.Name).ToArray();
        }

        /// <summary>
        /// Null when the property carries no such attribute.
        /// </summary>
        private static SqlColumnNamePropertyAttribute GetSqlColumnNamePropertyAttribute(PropertyInfo prop)
        {
            var propAtrr = (SqlColumnNamePropertyAttribute)Attribute.GetCustomAttribute(prop, typeof(SqlColumnNamePropertyAttribute));
            return propAtrr;
        }

        public static string GetColumName(PropertyInfo prop)
        {
            if (Attribute.IsDefined(prop, typeof(SqlColumnNamePropertyAttribute)))
            {
                var colName = GetSqlColumnNamePropertyAttribute(prop);
                if (colName != null) return colName.ColumnName;
            }
            return prop.Name;
        }

        /// <summary>
        /// Maps a renamed column back to the property name so that result columns carry property
        /// names. With brace, column KdNr on property Kunde gives "[KdNr] AS [Kunde]", and a
        /// property with no mapping gives "[Name]".
        /// </summary>
        public static string GetColumNameWithAlias(PropertyInfo prop, bool brace)
        {
            if (Attribute.IsDefined(prop, typeof(SqlColumnNamePropertyAttribute)))
            {
                string aliasname = null;
                var colName = GetSqlColumnNamePropertyAttribute(prop);
                if (colName != null) aliasname = colName.ColumnName;
                // Nur Alias 
                if (aliasname != null)
                {
                    if (brace)
                        return "[" + aliasname + "] AS [" + prop.Name + "]";
                    return aliasname + " AS " + prop.Name;
                }
            }
            if (brace)
                return "[" + prop.Name + "]";
            return prop.Name;
        }

        public static string InsertFieldsSqlTemplate<T>(T item, string ignoreProperties)
        {
            // Column names are bracketed here, while the user-defined field names appended after
            // them are not.
            string sql = string.Join(", ", SqlProperties(item.GetType(), ignoreProperties).Select(f => "[" + GetColumName(f) + "]").ToArray());
            if (item is UserDefinedFieldEntityBase udfe && udfe.UserDefinedFields.Any())
                sql += ", " + UserDefinedFieldsProvider.InsertFieldsSqlTemplate(udfe.UserDefinedFields);
            return sql;
        }

        public static string InsertParametersSqlTemplate<T>(T item, string ignoreProperties)
        {
            // Parameters carry the property name, not the mapped column name, so a renamed
            // property still binds as @PropertyName.
            string sql = string.Join(", ", SqlProperties(item.GetType(), ignoreProperties).Select(f => "@" + f.Name).ToArray());
            if (item is UserDefinedFieldEntityBase udfe && udfe.UserDefinedFields.Any())
                sql += ", " + UserDefinedFieldsProvider.InsertParametersSqlTemplate(udfe.UserDefinedFields);
            return sql;
        }

        public static string UpdateSqlTemplate<T>(T item, string ignoreProperties = null)
        {
            // Each pair reads "[Column]=@Property".
            string sql = string.Join(", ", SqlProperties(item.GetType(), ignoreProperties).Select(f => "[" + GetColumName(f) + "]=@" + f.Name).ToArray());
            if (item is UserDefinedFieldEntityBase udfe && udfe.UserDefinedFields.Any())
                sql += ", " + UserDefinedFieldsProvider.UpdateSqlTemplate(udfe.UserDefinedFields);
            return sql;
        }

        public static string SelectSqlTemplate<T>(T item, string ignoreProperties)
        {
            string sql = string.Join(", ", SqlProperties(item.GetType(), ignoreProperties).Select(f => GetColumNameWithAlias(f, true) ?? "").ToArray());
            if (item is UserDefinedFieldEntityBase udfe && udfe.UserDefinedFields.Any())
                sql += ", " + UserDefinedFieldsProvider.SelectSqlTemplate(udfe.UserDefinedFields);
            return sql;
        }

        public static string GetSqlInsertString<T>(T item, string tableName, string addProperties = null, string ignoreProperties = null, bool cache = false)
        {
            if (cache)
            {
                // Keyed by the compile-time type T, while the text itself is built from item's
                // runtime type.
                var sql = _cache.Get(typeof(T), tableName + "_Insert");
                if (sql != null)
                    return sql;
            }
            var addp = addProperties == null ? null : addProperties + ", ";
            var addpv = addProperties == null ? "" : string.Join(", ", addProperties.Split(',').Select(f => "@" + f.Trim()).ToArray()) + ", ";
            var insert = "insert into " + tableName + " (" + addp + InsertFieldsSqlTemplate(item, ignoreProperties) + ")  values (" + addpv + InsertParametersSqlTemplate(item, ignoreProperties) + ")";
            if (cache)
                _cache.Add(typeof(T), tableName + "_Insert", insert);
            return insert;
        }

        public static string GetSqlUpdateString<T>(T item, string tableName, string clause, string ignoreProperties = null, bool cache = false)
        {
            if (cache)
            {
                var sql = _cache.Get(item.GetType(), tableName + "_Update");
                if (sql != null)
                    return sql;
            }
            // The clause follows "where" exactly as given, so it must be valid SQL, and any
            // parameters it names must be supplied by the caller.
            return "update " + tableName + " set " + UpdateSqlTemplate(item, ignoreProperties) + " where " + clause;
        }

        public static string GetSqlSelectString<T>(T item, string tableName, string clause, UserDefinedFieldsCollection userDefinedFields, string ignoreProperties = null, bool cache = false)
        {
            if (cache)
            {
                var sql = _cache.Get(typeof(T), tableName + "_Select");
                if (sql != null)
                    return sql;
            }

            // The select list uses the aliased columns and appends the item's own user-defined
            // fields.
            return "select " + SelectSqlTemplate(item, ignoreProperties) + " from " + tableName + " where " + clause;
        }

        public static string GetUpsertSqlightString<T>(T item, string tablename, string primaryKeyColumns, string clause, string ignoreproperties = null, bool cache = false)
        {
            // Appends an ON CONFLICT ... DO UPDATE SET clause, the SQLite upsert syntax, to an
            // uncached insert. The conflict target is the given key column list, and the update
            // reassigns every generated column, user-defined fields included.
            return GetSqlInsertString(item, tablename, ignoreProperties: ignoreproperties) + " on conflict (" + primaryKeyColumns + ") do  update set " + UpdateSqlTemplate(item, ignoreproperties);
        }
    }
}
