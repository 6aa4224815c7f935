/*
 * Converts shared user-defined fields into the engine's UserDefinedField types and copies values
 * between two engine field collections by name.
 */
using System;
using System.Globalization;
using System.Linq;

using belnetor.Shared.Data;

using Renlarex.OfficeLine.Engine;

using UserDefinedField = Renlarex.OfficeLine.Engine.UserDefinedField;

namespace belnetor.Sage100.Integration;

public static class UserDefinedFieldsCollectionExtensions
{
    /// <summary>
    /// The field name is used for both of the first two constructor arguments, and a missing size
    /// becomes 0.
    /// </summary>
    public static UserDefinedField ToSageUserDefinedField(this Shared.Data.UserDefinedField source) =>
        new UserDefinedField(source.Field, source.Field, source.Size.GetValueOrDefault(), source.Readonly, source.Type, source.Nullable, source.DefaultValue)
        {
            Value = source.Value
        };

    public static UserDefinedFieldCollection ToSageUserDefinedFields(this UserDefinedFieldsCollection col)
    {
        var userfields = new UserDefinedFieldCollection();
        foreach (var ufield in col)
        {
            userfields.Add(ToSageUserDefinedField(ufield));
        }

        return userfields;
    }

    /// <summary>
    /// Matches field names case-insensitively. Names in excludeFields and fields absent from the
    /// destination are skipped.
    /// </summary>
    public static void Overwrite(this UserDefinedFieldCollection userfields, UserDefinedFieldCollection userfieldsDestination, string[] excludeFields = null, bool overwriteNull = false)
    {
        excludeFields ??= new string[] { };
        excludeFields = excludeFields.Select(f => f.ToLower()).ToArray();

        foreach (var ufield in userfields.Where(uf => !excludeFields.Contains(uf.Name.ToLower())).ToList())
        {
            var fieldDestination = userfieldsDestination.FirstOrDefault(f => f.Name.ToLower() == ufield.Name.ToLower());
            if (fieldDestination == null)
                continue;

            // Unless overwriteNull is set, a null or empty source value leaves the destination
            // value untouched. For example, with fields "Farbe" = "" and "Menge" = 5, only Menge
            // is copied.
            if (!overwriteNull && (ufield.Value == null || Convert.ToString(ufield.Value, CultureInfo.CurrentCulture).Length == 0))
                continue;

            fieldDestination.Value = ufield.Value;
        }
    }
}
