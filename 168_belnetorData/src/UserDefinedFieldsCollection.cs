using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Data
{
    /// <summary>
    /// User defined fields of one class (USysClassFields), keyed by the lower-cased field name.
    /// </summary>
    public class UserDefinedFieldsCollection : KeyedCollection<string, UserDefinedField>
    {
        public string ClassName { get; set; }

        public UserDefinedFieldsCollection()
        {
        }

        public UserDefinedFieldsCollection(string className)
        {
            ClassName = className;
        }

        protected override string GetKeyForItem(UserDefinedField item)
        {
            return item.Field.ToLowerInvariant();
        }

        public new bool Contains(string key)
        {
            return base.Contains(key.ToLowerInvariant());
        }

        public new UserDefinedField this[string key] => base[key.ToLowerInvariant()];

        public UserDefinedFieldsCollection Clone()
        {
            var clone = new UserDefinedFieldsCollection(ClassName);
            foreach (var field in this)
            {
                clone.Add(field.Clone());
            }
            return clone;
        }

        /// <summary>
        /// Copies the values of this collection into the fields of the same name in userFields.
        /// </summary>
        public void CopyTo(UserDefinedFieldsCollection userFields)
        {
            if (userFields == null)
            {
                return;
            }
            foreach (var field in userFields.Where(f => Contains(f.Field)))
            {
                field.Value = this[field.Field].Value;
            }
        }
    }

    public static class UserDefinedFieldsProvider
    {
        private static readonly ConcurrentDictionary<string, UserDefinedFieldsCollection> _cache = new();

        /// <summary>
        /// User defined fields of the entity type T, or null when T carries none.
        /// </summary>
        public static UserDefinedFieldsCollection Get<T>(IDbConnection conn, IDbTransaction trans) where T : new()
        {
            if (new T() is UserDefinedFieldEntityBase entity)
            {
                return Get(conn, trans, entity.UserDefinedFieldsClassName);
            }
            return null;
        }

        /// <summary>
        /// Field definitions of a class, read once per database and class; each call returns a copy.
        /// </summary>
        public static UserDefinedFieldsCollection Get(IDbConnection conn, IDbTransaction transaction, string className)
        {
            var cacheKey = conn.Database + "_" + className;
            if (!_cache.TryGetValue(cacheKey, out UserDefinedFieldsCollection userFields))
            {
                userFields = new UserDefinedFieldsCollection(className);
                foreach (var field in conn.Query<UserDefinedField>("select * from USysClassFields where Class = @className", new { className }, transaction))
                {
                    userFields.Add(field);
                }
                _cache.TryAdd(cacheKey, userFields);
            }
            return userFields.Clone();
        }

        public static void ResetCache()
        {
            _cache.Clear();
        }
    }
}
