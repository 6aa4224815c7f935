/*
 * Keeps user-defined field definitions per class in a case-insensitive keyed collection and loads
 * them from the USysClassFields table. One master collection is cached per database name and
 * class. Callers always receive a clone of the cached collection, so values they set never reach
 * the cache or other callers. Static helpers turn a collection into the column, parameter and
 * assignment lists that SqlBuilder appends.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Extensions.Data
{
    public class UserDefinedFieldsCollection : System.Collections.ObjectModel.KeyedCollection<string, UserDefinedField>
    {
        public string ClassName { get; }

        public UserDefinedFieldsCollection(string className)
        {
            ClassName = className;
        }

        /// <summary>
        /// Keys are the lowercased field names, so lookups ignore case, and adding two fields whose
        /// names differ only in case throws ArgumentException.
        /// </summary>
        protected override string GetKeyForItem(UserDefinedField item)
        {
            return item.Field.ToLowerInvariant();
        }

        public UserDefinedFieldsCollection Clone()
        {
            // Each field is cloned, so setting a value on the clone leaves the original untouched.
            var clone = new UserDefinedFieldsCollection(ClassName);
            foreach (UserDefinedField field in this)
                clone.Add(field.Clone());
            return clone;
        }

        /// <summary>
        /// Copies values from this collection into userFields, wherever this collection has a field
        /// of the same name. Nulls are copied too, and fields unknown here keep their values.
        /// </summary>
        public void CopyTo(UserDefinedFieldsCollection userFields)
        {
            foreach (var f in userFields.Where(f => Contains(f.Field.ToLowerInvariant())))
                f.Value = this[f.Field.ToLowerInvariant()].Value;
        }

        /// <summary>
        /// Also copies from this collection into the destination, but by default a null source
        /// value leaves the destination value in place; overwriteNull copies nulls as well.
        /// </summary>
        public void Overwrite(UserDefinedFieldsCollection userfieldsDestination, bool overwriteNull = false)
        {
            foreach (var ufield in this)
            {
                var field = userfieldsDestination.FirstOrDefault(f => f.Field.ToLower() == ufield.Field.ToLower());
                if (field == null)
                    continue;
                if (!overwriteNull && ufield.Value == null)
                    continue;
                field.Value = ufield.Value;
            }

        }

        /// <summary>
        /// Lowercases the key so any casing works; the base Contains would match only a key that is
        /// already lowercased.
        /// </summary>
        public bool Contains(string key)
        {
            return base.Contains(key.ToLowerInvariant());
        }

        // Dynamic direct field access
        public new UserDefinedField this[string key] => base[key.ToLowerInvariant()];

        /// <summary>
        /// One-directional: every field here must exist in userFields with a value that IsIdentical
        /// accepts, while extra fields in userFields are ignored. An empty collection therefore
        /// matches anything.
        /// </summary>
        public bool IsIdentical(UserDefinedFieldsCollection userFields)
        {
            foreach (var udf in this)
            {
                if (!userFields.Contains(udf.Field))
                    return false;
                var v = userFields[udf.Field];
                if (!udf.IsIdentical(v))
                    return false;
            }
            return true;
        }


    }

    public static class UserDefinedFieldsProvider
    {
        /// <summary>
        /// Keyed by the connection's database name, then "_", then the class name, and shared by
        /// every caller until ResetCache empties it.
        /// </summary>
        private static ConcurrentDictionary<string, UserDefinedFieldsCollection> _cache
            = new ConcurrentDictionary<string, UserDefinedFieldsCollection>();

        public static void ResetCache()
        {
            _cache.Clear();
        }

        public static UserDefinedFieldsCollection GetUserDefinedFields(this IDbConnection cnn, IDbTransaction trans, string className)
        {

            var cacheKey = cnn.Database + "_" + className;

            // On a hit the stored master copy is cloned, so the caller's changes stay local.
            if (_cache.TryGetValue(cacheKey, out UserDefinedFieldsCollection userFields))
                return userFields.Clone();

            userFields = new UserDefinedFieldsCollection(className);

            const string CMD = "SELECT * FROM USysClassFields WHERE Class = @className";

            // Dapper maps each row of the class's field definitions onto a UserDefinedField by
            // column name.
            foreach (var udf in cnn.Query<UserDefinedField>(CMD, new { className }, trans))
            {
                userFields.Add(udf);
            }
            // If two callers miss at the same time, both query and TryAdd keeps whichever
            // collection arrives first; each caller still returns its own clone.
            _cache.TryAdd(cacheKey, userFields);
            return userFields.Clone();
        }

        public static string InsertFieldsSqlTemplate(UserDefinedFieldsCollection userFields)
        {
            // Field names go out unbracketed and in collection order. The parameter list below
            // enumerates the same order, so values line up.
            return string.Join(", ", userFields.Select(f => f.Field).ToArray());
        }
        public static string InsertParametersSqlTemplate(UserDefinedFieldsCollection userFields)
        {
            return string.Join(", ", userFields.Select(f => "@" + f.Field).ToArray());
        }
        public static string UpdateSqlTemplate(UserDefinedFieldsCollection userFields)
        {
            return string.Join(", ", userFields.Select(f => f.Field + "=@" + f.Field).ToArray());
        }
        public static string SelectSqlTemplate(UserDefinedFieldsCollection userFields)
        {
            return string.Join(", ", userFields.Select(f => (f.Field) ?? "").ToArray());
        }
    }

}
