/*
 * Base for entities that carry user-defined fields alongside their mapped properties. Both
 * properties are marked SqlIgnoreProperty, so SqlBuilder's property lists leave them out and add
 * the field columns through UserDefinedFieldsProvider instead. GetDynamicParameters extends the
 * base class's parameters with one parameter per user-defined field. Each is named by Field,
 * matching the "@Field" placeholders of those templates, and its value is converted to the CLR
 * type its field Type calls for.
 */
using System;
using Dapper;
using System.Collections.Generic;

namespace belnetor.Extensions.Data
{
    public abstract class UserDefinedFieldEntityBase : DapperEntity
    {
        [SqlIgnoreProperty]
        public abstract string UserDefinedFieldsClassName { get; }

        /// <summary>
        /// Starts as an empty collection, so the SqlBuilder templates add no field columns until a
        /// populated collection is assigned.
        /// </summary>
        [SqlIgnoreProperty]
        public virtual UserDefinedFieldsCollection UserDefinedFields { get; set; } = new UserDefinedFieldsCollection("undefined");

        public override DynamicParameters GetDynamicParameters(Dictionary<string, object> additionalParameters)
        {
            var parameters = base.GetDynamicParameters(additionalParameters);
            // A null collection adds nothing, and the base parameters are returned as they are.
            if (UserDefinedFields == null)
                return parameters;
            foreach (UserDefinedField prop in UserDefinedFields)
            {
                try
                {
                    // Reading Value may first fill in a default. DBNull is then replaced by null
                    // on the field itself, so building parameters changes the collection.
                    if (prop.Value == DBNull.Value)
                        prop.Value = null;
                    switch (prop.Type)
                    {
                        case UserDefinedFieldTypEnum.Boolean:
                            // Boolean values go through ELBELORBoolConverter rather than as a plain
                            // bool.
                            parameters.Add(prop.Field, ELBELORBoolConverter.ToELBELORBool(prop.Value));
                            break;
                        case UserDefinedFieldTypEnum.Date:
                            // The cast needs a DateTime or null; any other stored type throws
                            // InvalidCastException, which is caught below.
                            parameters.Add(prop.Field, (DateTime?)prop.Value);
                            break;
                        case UserDefinedFieldTypEnum.Integer:
                            // Integer fields go out as short. A long is converted with overflow
                            // checking, so 70000 throws. Text is parsed, and unparsable text sends
                            // DBNull. Any other value must already be a boxed short for the cast
                            // to succeed.
                            if (prop.Value == null)
                                parameters.Add(prop.Field, null);
                            else if (prop.Value.GetType() == typeof(long))
                                parameters.Add(prop.Field, Convert.ToInt16(prop.Value));
                            else if (prop.Value.GetType() == typeof(string))
                            {
                                if (short.TryParse(prop.Value.ToString(), out var intvalue))
                                    parameters.Add(prop.Field, intvalue);
                                else
                                    parameters.Add(prop.Field, DBNull.Value);

                            }
                            else
                                parameters.Add(prop.Field, (short?)prop.Value);
                            break;
                        case UserDefinedFieldTypEnum.LongInteger:
                            // LongInteger follows the same scheme with int: long 5 becomes int 5,
                            // "12" becomes 12 and "x" becomes DBNull.
                            if (prop.Value == null)
                                parameters.Add(prop.Field, null);
                            else if (prop.Value.GetType() == typeof(long))
                                parameters.Add(prop.Field, Convert.ToInt32(prop.Value));
                            else if (prop.Value.GetType() == typeof(string))
                            {
                                if (int.TryParse(prop.Value.ToString(), out var intvalue))
                                    parameters.Add(prop.Field, intvalue);
                                else
                                    parameters.Add(prop.Field, DBNull.Value);

                            }
                            else
                                parameters.Add(prop.Field, (int?)prop.Value);
                            break;
                        case UserDefinedFieldTypEnum.Money:
                            // Money values of any convertible type go out as decimal through
                            // Convert.ToDecimal.
                            if (prop.Value == null)
                                parameters.Add(prop.Field, null);
                            else if (prop.Value.GetType() == typeof(double))
                                parameters.Add(prop.Field, Convert.ToDecimal(prop.Value));
                            else
                                parameters.Add(prop.Field, Convert.ToDecimal(prop.Value));
                            break;
                        case UserDefinedFieldTypEnum.Text:
                            parameters.Add(prop.Field, (string)prop.Value);
                            break;
                        default:
                            throw new NotSupportedException("Unknown Type for userdefined field " + prop.Field);
                    }
                }
                catch (Exception inex)
                {
                    // Every failure for a field is rethrown as a plain Exception whose message
                    // names the field and repeats the inner message.
                    throw new Exception("UserField casting " + prop.Field + ": " + inex.Message);
                }
            }
            return parameters;
        }
    }
}
