/*
 * Extends DapperEntity's parameter building so that an entity's user defined fields travel as
 * extra SQL parameters beside its ordinary properties. Each field's Type picks the CLR type its
 * value is converted to. A type with no case raises UserDefinedFieldException carrying the failing
 * field, which stops the whole parameter build.
 */
using System;
using System.Collections.Generic;
using Dapper;

namespace belnetor.Data
{
    /// <summary>
    /// Entity with user defined fields; its SQL parameters carry each field under the field's name.
    /// </summary>
    public abstract class UserDefinedFieldEntityBase : DapperEntity
    {
        [SqlIgnoreProperty]
        public abstract string UserDefinedFieldsClassName { get; }

        [SqlIgnoreProperty]
        public virtual UserDefinedFieldsCollection UserDefinedFields { get; set; } = new UserDefinedFieldsCollection();

        /// <summary>
        /// The base parameters come first. Then one parameter is added per field, named by
        /// field.Field.
        /// </summary>
        public override DynamicParameters GetDynamicParameters(Dictionary<string, object> additionalParameters)
        {
            var parameters = base.GetDynamicParameters(additionalParameters);
            // Both a null and an empty collection leave just the base parameters.
            if (UserDefinedFields == null)
            {
                return parameters;
            }
            foreach (var field in UserDefinedFields)
            {
                switch (field.Type)
                {
                    case UserDefinedFieldTypEnum.Boolean:
                        parameters.Add(field.Field, ELBELORBoolConverter.ToELBELORBool(field.Value));
                        break;
                    case UserDefinedFieldTypEnum.Date:
                        parameters.Add(field.Field, field.GetValue<DateTime>());
                        break;
                    case UserDefinedFieldTypEnum.Integer:
                        // Integer is passed as short and LongInteger as int. The aliases Long,
                        // Decimal and Datum share these cases because they have the same enum
                        // values.
                        parameters.Add(field.Field, field.GetValue<short>());
                        break;
                    case UserDefinedFieldTypEnum.LongInteger:
                        parameters.Add(field.Field, field.GetValue<int>());
                        break;
                    case UserDefinedFieldTypEnum.Money:
                        parameters.Add(field.Field, field.GetValue<decimal>());
                        break;
                    case UserDefinedFieldTypEnum.Text:
                        parameters.Add(field.Field, field.GetString());
                        break;
                    default:
                        // Type None (0) and any number without a case end here. So a field with no
                        // type throws instead of being skipped.
                        throw new UserDefinedFieldException(field, $"Unknown Type {field.Type} for user defined field: {field.Field}");
                }
            }
            return parameters;
        }
    }

    public class UserDefinedFieldException : Exception
    {
        public UserDefinedField Field { get; }

        /// <summary>
        /// The message is prefixed with the field name; a null field gives a prefix of just ": ".
        /// </summary>
        public UserDefinedFieldException(UserDefinedField field, string message) : base($"{field?.Field}: {message}")
        {
            Field = field;
        }
    }
}
