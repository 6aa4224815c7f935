/*
 * Builds T-SQL insert, update, select, save, upsert and insert-if-missing text from an entity's
 * public properties, and runs some of it through Dapper. Every template starts from SqlProperties,
 * which filters and name-sorts the properties so that separately built column and @parameter lists
 * line up by position. Entities deriving from UserDefinedFieldEntityBase get their user-defined
 * fields appended after the regular ones. On a cache miss the generic overloads create a new T and
 * load those fields over the connection first. Finished strings can be kept in one static cache
 * keyed by type and table name plus a statement suffix.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using Dapper;

namespace belnetor.Shared.Data
{
    public static class SqlBuilder
    {
        /// <summary>
        /// Returns the properties that become columns: the type's public properties without
        /// SqlIgnoreProperty, minus the names in the comma-separated ignore list, which are trimmed
        /// and lower-cased on both sides. Example: " Id , name" drops properties Id and Name.
        /// </summary>
        private static PropertyInfo[] SqlProperties(Type type, string ignoreProperties)
        {
            // An empty array rather than null lets the Contains check run when no ignore names are
            // given.
            var ignore = new string[] { };

            if (ignoreProperties != null)
                ignore = ignoreProperties.Split(',').Select(e => e.Trim().ToLower()).ToArray();

            // The leading false || changes nothing, because && binds tighter, so both conditions
            // must hold. Sorting by property name rather than column name keeps every list built
            // from one type in the same order.
            return type.GetProperties().Where(e =>
                    false
                    || Attribute.IsDefined(e, typeof(SqlIgnorePropertyAttribute)) == false
                    && ignore.Contains(e.Name.ToLower()) == false
                )
                .OrderBy(p => p.Name)
                .ToArray();
        }

        public static string InsertFieldsSqlTemplate(object entity, string ignoreProperties)
        {
            // Gives a bracketed column list such as "[Code], [cust_id]", where cust_id would come
            // from a SqlColumnNameProperty attribute.
            var fields = string.Join(", ", SqlProperties(entity.GetType(), ignoreProperties).Select(e => "[" + GetColumName(e) + "]").ToArray());
            // User-defined fields are added only when the entity has at least one, so an empty set
            // adds no trailing comma.
            if (entity is UserDefinedFieldEntityBase ude)
            {
                if (ude.UserDefinedFields.Count > 0)
                    fields += ", " + UserDefinedFieldsProvider.InsertFieldsSqlTemplate(ude.UserDefinedFields);
            }
            return fields;
        }

        public static string InsertParametersSqlTemplate(object entity, string ignoreProperties)
        {
            // Same property order as the field list, but each entry is @ plus the property name,
            // not the column name, so it matches the names DynamicParameters takes from the
            // entity.
            var parameters = string.Join(", ", SqlProperties(entity.GetType(), ignoreProperties).Select(e => "@" + e.Name).ToArray());
            if (entity is UserDefinedFieldEntityBase ude)
            {
                if (ude.UserDefinedFields.Count > 0)
                    parameters += ", " + UserDefinedFieldsProvider.InsertParametersSqlTemplate(ude.UserDefinedFields);
            }
            return parameters;
        }

        public static string UpdateSqlTemplate(object entity, string ignoreProperties)
        {
            // Each pair is "[column]=@Property", so a renamed column still binds to the parameter
            // named after its property.
            var parameters = string.Join(", ", SqlProperties(entity.GetType(), ignoreProperties).Select(e => "[" + GetColumName(e) + "]" + "=@" + e.Name).ToArray());
            if (entity is UserDefinedFieldEntityBase ude)
            {
                if (ude.UserDefinedFields.Count > 0)
                    parameters += ", " + UserDefinedFieldsProvider.UpdateSqlTemplate(ude.UserDefinedFields);
            }
            return parameters;
        }

        public static string SelectSqlTemplate(object entity, string ignoreProperties)
        {
            // Columns carry aliases back to property names, so Dapper maps renamed columns onto
            // the right properties.
            var columns = string.Join(", ", SqlProperties(entity.GetType(), ignoreProperties).Select(e => GetColumNameWithAlias(e, true) ?? "").ToArray());
            if (entity is UserDefinedFieldEntityBase ude)
            {
                if (ude.UserDefinedFields.Count > 0)
                    columns += ", " + UserDefinedFieldsProvider.SelectSqlTemplate(ude.UserDefinedFields);
            }
            return columns;
        }

        /// <summary>
        /// The Type overloads never add user-defined fields, and their insert-field and update
        /// lists use unbracketed column names, unlike the object overloads.
        /// </summary>
        public static string InsertFieldsSqlTemplate(Type type, string ignoreProperties)
        {
            return string.Join(", ", SqlProperties(type, ignoreProperties).Select(GetColumName).ToArray());
        }

        public static string InsertParametersSqlTemplate(Type type, string ignoreProperties)
        {
            return string.Join(", ", SqlProperties(type, ignoreProperties).Select(e => "@" + e.Name).ToArray());
        }

        public static string UpdateSqlTemplate(Type type, string ignoreProperties)
        {
            return string.Join(", ", SqlProperties(type, ignoreProperties).Select(e => GetColumName(e) + "=@" + e.Name).ToArray());
        }

        public static string SelectSqlTemplate(Type type, string ignoreProperties)
        {
            return string.Join(", ", SqlProperties(type, ignoreProperties).Select(e => GetColumNameWithAlias(e, true) ?? "").ToArray());
        }

        /// <summary>
        /// Shared by all statement builders. A lookup passes only the type and table name plus a
        /// suffix such as _Insert, so the clause, addProperties and ignore lists are not part of
        /// the key; once a string is stored, later cached calls for that type and table get it back
        /// whatever those arguments are.
        /// </summary>
        private static SqlBuilderCache _cache = new SqlBuilderCache();

        /// <summary>
        /// Merges several ignore lists into one comma-separated string, skipping null or blank
        /// entries, and returns null when none remain. Example: (null, "Id", " ") gives "Id".
        /// </summary>
        private static string IgnoreList(params string[] lists)
        {
            var names = lists.Where(l => !string.IsNullOrWhiteSpace(l)).ToArray();
            return names.Length == 0 ? null : string.Join(", ", names);
        }

        public static string GetSqlInsertString(this object entity, string tableName, string addProperties = null, string ignoreProperties = null, bool cache = false, string readOnlyProperties = null, string outputColumn = null)
        {
            // read-only columns (rowversion) are not written, nor the column the database fills (outputColumn, 097)
            ignoreProperties = IgnoreList(ignoreProperties, readOnlyProperties, outputColumn);
            if (cache)
            {
                var cachedSql = _cache.Get(entity.GetType(), tableName + "_Insert");
                if (cachedSql != null)
                    return cachedSql;
            }

            // addProperties go into the column list as given, unbracketed, while the value list
            // trims each name and prefixes @. Example: "A, B" yields "A, B, " and "@A, @B, ", so
            // those names must also be supplied as parameters, as Insert does from
            // nameValueParams.
            var addProperitiesComma = addProperties == null ? null : addProperties + ", ";
            var addPropertiesAt = addProperties == null ? "" : string.Join(", ", addProperties.Split(',').Select(e => "@" + e.Trim())) + ", ";

            // Shape: "insert into T (extra, entity columns) values (@extra, entity parameters)",
            // with both lists in the same order.
            var sql = "insert into " + tableName + " ("
                                 + addProperitiesComma
                                 + InsertFieldsSqlTemplate(entity, ignoreProperties)
                                 + ") values ("
                                 + addPropertiesAt
                                 + InsertParametersSqlTemplate(entity, ignoreProperties)
                                 + ")";

            if (cache)
                _cache.Add(entity.GetType(), tableName + "_Insert", sql);

            return sql;
        }

        /// <summary>
        /// identityColumn, skipProperties and exceptColumns (the names the MDE code uses) are left out of
        /// the columns like ignoreProperties, and with ignoreRowVersion the rowversion column Timestamp; the
        /// statement is the same with or without a transaction (useTransaction) and an insert has no comparisons
        /// (equalsOperators).
        /// </summary>
        public static string GetSqlInsertString<T>(this IDbConnection conn, IDbTransaction trans, string tableName, string addProperties = null, string ignoreProperties = null, bool cache = false,
            string identityColumn = null, bool useTransaction = false, string skipProperties = null, string exceptColumns = null, bool equalsOperators = true, bool ignoreRowVersion = false,
            string readOnlyProperties = null, bool storeIdentityID = false) where T : new()
        {
            // readOnlyProperties (088's name) are left out like ignoreProperties; storeIdentityID: the caller reads SCOPE_IDENTITY() itself
            ignoreProperties = IgnoreList(ignoreProperties, identityColumn, skipProperties, exceptColumns, ignoreRowVersion ? "Timestamp" : null, readOnlyProperties);
            // On a cache hit no T is created and no user-defined fields are loaded, so the field
            // set is the one current when the string was first stored.
            if (cache)
            {
                var cachedSql = _cache.Get(typeof(T), tableName + "_Insert");
                if (cachedSql != null)
                    return cachedSql;
            }

            // A fresh T serves only as a template. Its runtime type is T, so the object overload
            // stores the string under the same key this method looks up.
            var entity = new T();
            if (entity is UserDefinedFieldEntityBase ude)
            {
                // The user-defined fields are loaded with the given connection and transaction
                // before the templates read them. ignoreProperties is already merged, so the
                // nested call adds nothing more to it.
                ude.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, ude.UserDefinedFieldsClassName);
                return GetSqlInsertString(ude, tableName, addProperties, ignoreProperties, cache);
            }
            else
            {
                return GetSqlInsertString(entity, tableName, addProperties, ignoreProperties, cache);
            }
        }

        public static string GetSqlUpdateString(object entity, string tableName, string clause, string ignoreProperties = null, bool cache = false, string readOnlyProperties = null)
        {
            ignoreProperties = IgnoreList(ignoreProperties, readOnlyProperties);
            // The cache is checked before the clause test, so a stored string is returned even
            // when the clause is empty.
            if (cache)
            {
                var cachedSql = _cache.Get(entity.GetType(), tableName + "_Update");
                if (cachedSql != null)
                    return cachedSql;
            }

            // A null or empty clause is refused, so this builder never produces an update without
            // a where.
            if (string.IsNullOrEmpty(clause))
                throw new ArgumentNullException("No update without Where condition");

            // Example: properties Id and Name, ignoreProperties "Id" and clause "Id=@Id" give
            // "update T set [Name]=@Name where Id=@Id".
            var sql = @"update " + tableName + @" set " + UpdateSqlTemplate(entity, ignoreProperties) + @" where " + clause;

            if (cache)
                _cache.Add(entity.GetType(), tableName + "_Update", sql);

            return sql;
        }
        public static string GetSqlUpdateString<T>(this IDbConnection conn, IDbTransaction trans, string tableName, string clause, string ignoreProperties = null, bool cache = false,
            string identityColumn = null, bool useTransaction = false, bool ignoreRowVersion = false, string readOnlyProperties = null, bool updateByNames = false) where T : new()
        {
            // readOnlyProperties (088's name) are left out like ignoreProperties; columns are always set by name (updateByNames)
            ignoreProperties = IgnoreList(ignoreProperties, identityColumn, ignoreRowVersion ? "Timestamp" : null, readOnlyProperties);
            if (cache)
            {
                var cachedSql = _cache.Get(typeof(T), tableName + "_Update");
                if (cachedSql != null)
                    return cachedSql;
            }

            // As in the generic insert, a new T gets its user-defined fields loaded, then the
            // object overload builds and caches the text.
            var entity = new T();
            if (entity is UserDefinedFieldEntityBase ude)
            {
                ude.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, ude.UserDefinedFieldsClassName);
                return GetSqlUpdateString(ude, tableName, clause, ignoreProperties, cache);
            }
            else
            {
                return GetSqlUpdateString(entity, tableName, clause, ignoreProperties, cache);
            }
        }

        /// <summary>
        /// ignoreProperties is passed through unmerged, since this builder takes no read-only list.
        /// As with update, the clause check comes after the cache lookup.
        /// </summary>
        public static string GetSqlSelectString(object entity, string tableName, string clause, string ignoreProperties = null, bool cache = false)
        {
            if (cache)
            {
                var cachedSql = _cache.Get(entity.GetType(), tableName + "_Select");
                if (cachedSql != null)
                    return cachedSql;
            }

            if (string.IsNullOrEmpty(clause))
                throw new ArgumentNullException("No Select without Where condition");

            // Example: a property Code mapped to column code_x gives "SELECT [code_x] AS [Code]
            // FROM T WHERE clause".
            var sql = @"SELECT " + SelectSqlTemplate(entity, ignoreProperties) + @" FROM " + tableName + @" WHERE " + clause;

            if (cache)
                _cache.Add(entity.GetType(), tableName + "_Select", sql);

            return sql;
        }
        public static string GetSqlSelectString<T>(IDbConnection conn, IDbTransaction trans, string tableName, string clause = null, string ignoreProperties = null, bool cache = false, string where = null, string orderBy = null) where T : new()
        {
            // where: the condition under the name the pallet code (026) gives it; orderBy: the sort of the rows
            if (where != null || orderBy != null)
                return GetSqlSelectString<T>(conn, trans, tableName, clause ?? where, ignoreProperties, cache) + (orderBy == null ? "" : " ORDER BY " + orderBy);
            if (cache)
            {
                var cachedSql = _cache.Get(typeof(T), tableName + "_Select");
                if (cachedSql != null)
                    return cachedSql;
            }

            var entity = new T();
            if (entity is UserDefinedFieldEntityBase ude)
            {
                ude.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, ude.UserDefinedFieldsClassName);
                return GetSqlSelectString(ude, tableName, clause, ignoreProperties, cache);
            }
            else
            {
                return GetSqlSelectString(entity, tableName, clause, ignoreProperties, cache);
            }
        }
        public static string GetSqlSaveString(object entity, string tableName, string clause, string addProperties = null, string ignoreProperties = null, bool cache = false)
        {
            if (cache)
            {
                var cachedSql = _cache.Get(entity.GetType(), tableName + "_Save");
                if (cachedSql != null)
                    return cachedSql;
            }

            // With cache false, neither part reads or writes the _Insert and _Update entries. The
            // update part throws when the clause is empty.
            string sqlInsert = GetSqlInsertString(entity, tableName, addProperties, ignoreProperties, false);
            // addProperties reach only the insert branch, so the update sets the entity's own
            // columns only.
            string sqlUpdate = GetSqlUpdateString(entity, tableName, clause, ignoreProperties, false);

            // The clause appears twice, in the existence test and in the update's where, so its
            // parameters must fit both. Result: "if not exists(select 1 from T where c) begin
            // insert … end else begin update … end".
            var sql = new System.Text.StringBuilder(@"if not exists(select 1 from " + tableName + " where " + clause + ")");
            sql.Append(" begin ");
            sql.Append(sqlInsert);
            sql.Append(" end");
            sql.Append(" else");
            sql.Append(" begin ");
            sql.Append(sqlUpdate);
            sql.Append(" end");

            var querySql = sql.ToString();

            if (cache)
                _cache.Add(entity.GetType(), tableName + "_Save", querySql);

            return querySql;
        }
        public static string GetSqlSaveString<T>(IDbConnection conn, IDbTransaction trans, string tableName, string clause, string addProperties = null, string ignoreProperties = null, bool cache = false) where T : new()
        {
            if (cache)
            {
                var cachedSql = _cache.Get(typeof(T), tableName + "_Save");
                if (cachedSql != null)
                    return cachedSql;
            }

            // No ignore lists are merged on this path; ignoreProperties reaches the object
            // overload unchanged.
            var entity = new T();
            if (entity is UserDefinedFieldEntityBase ude)
            {
                ude.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, ude.UserDefinedFieldsClassName);
                return GetSqlSaveString(ude, tableName, clause, addProperties, ignoreProperties, cache);
            }
            else
            {
                return GetSqlSaveString(entity, tableName, clause, addProperties, ignoreProperties, cache);
            }
        }
        public static string GetSqlUpsertString(this object entity, string tableName, string clause, string addProperties = null, string ignoreProperties = null, bool cache = false)
        {
            if (cache)
            {
                var cachedSql = _cache.Get(entity.GetType(), tableName + "_Upsert");
                if (cachedSql != null)
                    return cachedSql;
            }

            string sqlInsert = GetSqlInsertString(entity, tableName, addProperties, ignoreProperties, false);
            string sqlUpdate = GetSqlUpdateString(entity, tableName, clause, ignoreProperties, false);

            // The update runs first. @@ROWCOUNT then holds the rows it changed, and zero, meaning
            // no row matched the clause, triggers the insert. No statement may be placed between
            // the two, because any statement resets @@ROWCOUNT.
            var sql = new System.Text.StringBuilder(sqlUpdate + ";");
            sql.Append(" if (@@ROWCOUNT = 0) ");
            sql.Append(" begin ");
            sql.Append(sqlInsert);
            sql.Append(" end");

            var querySql = sql.ToString();

            if (cache)
                _cache.Add(entity.GetType(), tableName + "_Upsert", querySql);

            return querySql;
        }
        public static string GetSqlInsertIfNotExistsString(this object entity, string tableName, string clause, string addProperties = null, string ignoreProperties = null, bool cache = false)
        {
            if (cache)
            {
                var cachedSql = _cache.Get(entity.GetType(), tableName + "_InsertIfNotExists");
                if (cachedSql != null)
                    return cachedSql;
            }

            // Only the insert is built, so no clause check runs, and the clause is used only in
            // the existence test.
            var sqlInsert = GetSqlInsertString(entity, tableName, addProperties, ignoreProperties, false);
            var sql = new System.Text.StringBuilder();
            sql.Append(" if not exists(select 1 from " + tableName + " where " + clause + ") ");
            sql.Append(" begin ");
            sql.Append(sqlInsert);
            sql.Append(" end");

            var querySql = sql.ToString();

            if (cache)
                _cache.Add(entity.GetType(), tableName + "_InsertIfNotExists", querySql);

            return querySql;
        }
        /// <summary>
        /// userDefined false leaves the user-defined fields out; skipProperties, identityColumn and (ignoreRowVersion)
        /// Timestamp as ignoreProperties.
        /// </summary>
        public static string GetSqlUpsertString<T>(this IDbConnection conn, IDbTransaction trans, string tableName, string clause, string addProperties = null, string ignoreProperties = null, bool cache = false,
            bool userDefined = true, bool useTransaction = false, string skipProperties = null, string identityColumn = null, bool ignoreRowVersion = false) where T : new()
        {
            ignoreProperties = IgnoreList(ignoreProperties, skipProperties, identityColumn, ignoreRowVersion ? "Timestamp" : null);
            if (cache)
            {
                var cachedSql = _cache.Get(typeof(T), tableName + "_Upsert");
                if (cachedSql != null)
                    return cachedSql;
            }

            var entity = new T();
            // User-defined fields are loaded only in this branch; with userDefined false, the
            // entity keeps whatever fields a new T holds.
            if (entity is UserDefinedFieldEntityBase ude && userDefined)
            {
                ude.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, ude.UserDefinedFieldsClassName);
                return GetSqlUpsertString(ude, tableName, clause, addProperties, ignoreProperties, cache);
            }
            else
            {
                return GetSqlUpsertString(entity, tableName, clause, addProperties, ignoreProperties, cache);
            }
        }


        #region DapperDynamicParameters 

        /// <summary>
        /// Dapper takes the entity's public properties as a parameter template, the extra
        /// name/value pairs are added on top, and then each user-defined field is added under its
        /// Field name with its Value.
        /// </summary>
        public static DynamicParameters GetDynamicParameters(this object entity, Dictionary<string, object> nameValueParams = null)
        {
            var parms = new Dapper.DynamicParameters(entity);
            if (nameValueParams != null)
                parms.AddDynamicParams(nameValueParams);

            if (entity is UserDefinedFieldEntityBase ude)
            {
                foreach (UserDefinedField ufd in ude.UserDefinedFields)
                    parms.Add(ufd.Field, ufd.Value);
            }
            return parms;
        }

        public static object Insert(IDbConnection connection, IDbTransaction transaction, object entity, string tableName, Dictionary<string, object> nameValueParams = null, string ignoreProperties = null)
        {
            // The keys of nameValueParams become addProperties, so each extra pair is both an
            // inserted column and a parameter. Example: keys A and B give "A,B", which the insert
            // builder splits and trims.
            string addProperties = null;
            if (nameValueParams != null)
                addProperties = string.Join(",", nameValueParams.Keys.ToArray());

            var insertQuery = GetSqlInsertString(entity, tableName, addProperties, ignoreProperties);
            var parameters = GetDynamicParameters(entity, nameValueParams);

            // Returns the first column of the first row of any result set the statement yields, or
            // null when there is none.
            return connection.ExecuteScalar(insertQuery, parameters, transaction);
        }

        public static void Update(IDbConnection connection, IDbTransaction transaction, object entity, string tableName, string clause, Dictionary<string, object> nameValueParams = null, string ignoreProperties = null)
        {
            string addProperties = null;
            if (nameValueParams != null)
                addProperties = string.Join(",", nameValueParams.Keys.ToArray());

            var updateQuery = GetSqlUpdateString(entity, tableName, clause, ignoreProperties);
            // nameValueParams are still passed as parameters, so the clause can refer to them.
            var parameters = GetDynamicParameters(entity, nameValueParams);

            connection.Execute(updateQuery, parameters, transaction);
        }

        public static void Save(IDbConnection connection, IDbTransaction transaction, object entity, string tableName, string clause, Dictionary<string, object> nameValueParams = null, string ignoreProperties = null)
        {
            string addProperties = null;
            if (nameValueParams != null)
                addProperties = string.Join(",", nameValueParams.Keys.ToArray());

            // The extra pairs become insert columns in the not-exists branch; in the update branch
            // they can be used only through the clause.
            var saveQuery = GetSqlSaveString(entity, tableName, clause, addProperties, ignoreProperties);
            var parameters = GetDynamicParameters(entity, nameValueParams);

            connection.Execute(saveQuery, parameters, transaction);
        }

        public static void Upsert(IDbConnection connection, IDbTransaction transaction, object entity, string tableName, string clause, Dictionary<string, object> nameValueParams = null, string ignoreProperties = null, bool cache = false)
        {
            string addProperties = null;
            if (nameValueParams != null)
                addProperties = string.Join(",", nameValueParams.Keys.ToArray());

            // Unlike Insert, Update and Save, this passes the caller's cache flag on to the
            // builder.
            var upsertQuery = GetSqlUpsertString(entity, tableName, clause, addProperties, ignoreProperties, cache);
            var parameters = GetDynamicParameters(entity, nameValueParams);

            connection.Execute(upsertQuery, parameters, transaction);
        }

        #endregion

        #region Dapper GeneralGet 
        public static IEnumerable<T> Get<T>(IDbConnection connection, IDbTransaction transaction, string tableName, string clause, object parms = null)
        {
            // The readuncommitted table hint reads without waiting on locks, so rows from
            // uncommitted transactions can appear. Unlike the select builders, an empty clause is
            // allowed here and returns every row.
            var sql = "select * from " + tableName + " with (readuncommitted) ";
            if (!string.IsNullOrEmpty(clause))
                sql = sql + " where " + clause;

            // Passing true asks Dapper to buffer all rows into a list before returning.
            return connection.Query<T>(sql, parms, transaction, true);
        }
        #endregion

        #region Custom Column Name
        private static bool HasSqlColumnNamePropertyAttribute(PropertyInfo prop)
        {
            var attr = (SqlColumnNamePropertyAttribute)Attribute.GetCustomAttribute(prop, typeof(SqlColumnNamePropertyAttribute));
            return attr != null;
        }

        private static SqlColumnNamePropertyAttribute GetSqlColumnNamePropertyAttribute(PropertyInfo prop)
        {
            var attr = (SqlColumnNamePropertyAttribute)Attribute.GetCustomAttribute(prop, typeof(SqlColumnNamePropertyAttribute));
            return attr;
        }
        /// <summary>
        /// Uses the SqlColumnNameProperty column name when the attribute is present, otherwise the
        /// property name. IsDefined is checked first, so properties without the attribute skip
        /// fetching it.
        /// </summary>
        public static string GetColumName(PropertyInfo prop)
        {
            if (Attribute.IsDefined(prop, typeof(SqlColumnNamePropertyAttribute)))
            {
                var sp = GetSqlColumnNamePropertyAttribute(prop);
                if (sp != null)
                    return sp.ColumnName;
            }
            return prop.Name;
        }
        /// <summary>
        /// Only a renamed column gets an alias. Example with brace: "[cust_id] AS [CustomerId]",
        /// and "[CustomerId]" without the attribute. A null ColumnName falls back to the plain
        /// property name.
        /// </summary>
        public static string GetColumNameWithAlias(PropertyInfo prop, bool brace)
        {
            if (Attribute.IsDefined(prop, typeof(SqlColumnNamePropertyAttribute)))
            {
                string name = null;
                SqlColumnNamePropertyAttribute sp = GetSqlColumnNamePropertyAttribute(prop);
                if (sp != null)
                    name = sp.ColumnName;

                if (name != null)
                {
                    if (brace)
                        return "[" + name + "] AS [" + prop.Name + "]";
                    return name + " AS " + prop.Name;
                }
            }
            if (brace)
                return "[" + prop.Name + "]";
            return prop.Name;
        }
        #endregion

    }
}
