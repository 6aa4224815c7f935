/*
 * Holds the user-defined fields of one class in a collection keyed by lower-cased field name, and
 * loads them from USysClassFields through Dapper with a cache per connection string and class. The
 * provider builds each collection once, stores it and hands out only clones, so callers may change
 * values freely. Collections copy values to each other, compare with each other, and turn into
 * comma-separated column lists for SQL.
 */
using System.Collections.Concurrent;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// The user-defined fields of one class, keyed case-insensitively by field name.
    /// </summary>
    public class UserDefinedFieldsCollection : System.Collections.ObjectModel.KeyedCollection<string, UserDefinedField>
    {
        public UserDefinedFieldsCollection(string className)
        {
            ClassName = className;
        }

        public string ClassName { get; }

        /// <summary>
        /// Keys are lower-cased, so two fields differing only in case collide and Add throws
        /// ArgumentException.
        /// </summary>
        protected override string GetKeyForItem(UserDefinedField item) => item.Field.ToLowerInvariant();

        public UserDefinedFieldsCollection Clone()
        {
            var clone = new UserDefinedFieldsCollection(ClassName);
            foreach (var field in this)
                clone.Add(field.Clone());
            return clone;
        }

        /// <summary>Copies the values into the fields of the same name in userFields.</summary>
        public void CopyTo(UserDefinedFieldsCollection userFields)
        {
            // Walks the destination, so fields only in this collection are ignored; null values
            // are copied as well.
            foreach (var f in userFields.Where(f => Contains(f.Field)))
                f.Value = this[f.Field].Value;
        }

        /// <summary>Like CopyTo; null values are skipped unless overwriteNull is set.</summary>
        public void Overwrite(UserDefinedFieldsCollection userfieldsDestination, bool overwriteNull = false)
        {
            foreach (var ufield in this)
            {
                if (!userfieldsDestination.Contains(ufield.Field)) continue;
                if (!overwriteNull && ufield.Value == null) continue;
                userfieldsDestination[ufield.Field].Value = ufield.Value;
            }
        }

        /// <summary>
        /// These hide the base members to lower-case the key; called through a KeyedCollection
        /// reference, the base versions look up the raw key, so "Name" would miss the stored
        /// "name".
        /// </summary>
        public new bool Contains(string key) => base.Contains(key.ToLowerInvariant());

        public new UserDefinedField this[string key] => base[key.ToLowerInvariant()];

        public bool IsIdentical(UserDefinedFieldsCollection userFields)
        {
            // Only the fields of this collection are checked, so extra fields in userFields don't
            // matter: {a} against {a, b} is identical when a matches, the reverse is not.
            foreach (var udf in this)
            {
                if (!userFields.Contains(udf.Field)) return false;
                if (!udf.IsIdentical(userFields[udf.Field])) return false;
            }
            return true;
        }

        public bool IsIdentical(UserDefinedFieldsCollection userFields, bool ignoreEmptyStrings, bool ignoreDateTimeTicks)
        {
            foreach (var udf in this)
            {
                if (!userFields.Contains(udf.Field)) return false;
                if (!udf.IsIdentical(userFields[udf.Field], ignoreEmptyStrings, ignoreDateTimeTicks)) return false;
            }
            return true;
        }
    }

    /// <summary>
    /// Reads the user-defined field definitions of a class from USysClassFields, cached per database.
    /// </summary>
    public static class UserDefinedFieldsProvider
    {
        private static readonly ConcurrentDictionary<string, UserDefinedFieldsCollection> _cache = new ConcurrentDictionary<string, UserDefinedFieldsCollection>();

        public static void ResetCache() => _cache.Clear();

        public static UserDefinedFieldsCollection GetUserDefinedFields(IDbConnection cnn, IDbTransaction trans, string className)
        {
            // The connection string is part of the key, so the same class read from two databases
            // is cached twice.
            var cacheKey = cnn.ConnectionString + "_" + className;
            if (_cache.TryGetValue(cacheKey, out var userFields))
                return userFields.Clone();

            userFields = new UserDefinedFieldsCollection(className);
            const string CMD = "SELECT * FROM USysClassFields WHERE Class = @className";
            foreach (var udf in cnn.Query<UserDefinedField>(CMD, new { className }, trans))
                userFields.Add(udf);

            // When two callers miss at once both query; TryAdd keeps the first collection and each
            // caller still gets a clone of its own.
            _cache.TryAdd(cacheKey, userFields);
            return userFields.Clone();
        }

        public static UserDefinedFieldsCollection Get(IDbConnection cnn, IDbTransaction trans, string className) => GetUserDefinedFields(cnn, trans, className);

        public static string InsertFieldsSqlTemplate(UserDefinedFieldsCollection userFields) => string.Join(", ", userFields.Select(f => f.Field).ToArray());
        public static string InsertParametersSqlTemplate(UserDefinedFieldsCollection userFields) => string.Join(", ", userFields.Select(f => "@" + f.Field).ToArray());
        public static string UpdateSqlTemplate(UserDefinedFieldsCollection userFields) => string.Join(", ", userFields.Select(f => f.Field + "=@" + f.Field).ToArray());
        public static string SelectSqlTemplate(UserDefinedFieldsCollection userFields) => string.Join(", ", userFields.Select(f => f.Field ?? "").ToArray());
    }
}
