/*
 * Reads a user-defined field from a document type definition and converts it to bool, short, int
 * or string. The document type is picked by Mandant, type code and whether the entry is purchase
 * (Einkauf) or sales (Verkauf). Each reader follows the same steps: return the type's default for
 * a null Mandant, fetch the purchase or sales document type through BelegartenData, return the
 * default again if it is not found or lacks the field, otherwise convert the field's Value with
 * ConversionHelper. VerleihungBewegungWirkung builds on the short reader to turn the field
 * USER_VerleihBewegungsartKennung into a lending effect.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Telrirel;

namespace belnetor.Sage100.Wawi.Verleihung.Helper;

public static class BelegartHelper
{
    /// <summary>
    /// Because every lookup miss yields 0, a null Mandant or a document type without the field maps
    /// to None; a stored 1 gives Verleihung and a stored 2 gives Rücknahme.
    /// </summary>
    public static EnumVerleihung.VerleihWirkung VerleihungBewegungWirkung(
        Mandant mandant,
        string kennzeichen,
        Erfassungsart erfassungsart
    )
    {
        short wirkung = GetValueInt16(
            mandant,
            kennzeichen,
            erfassungsart,
            "USER_VerleihBewegungsartKennung"
        );
        return (EnumVerleihung.VerleihWirkung)wirkung;
    }

    /// <summary>
    /// Returns false for a null Mandant, an unknown document type, a missing field or an
    /// Erfassungsart other than Einkauf and Verkauf, so a miss cannot be told apart from a stored
    /// false.
    /// </summary>
    private static bool GetValueBool(
        Mandant mandant,
        string kennzeichen,
        Erfassungsart erfassungsart,
        string field
    )
    {
        if (mandant == null)
        {
            return false;
        }

        switch (erfassungsart)
        {
            case Erfassungsart.Einkauf:
                var belegartEk1 = BelegartenData.GetEk(mandant, kennzeichen, false);
                // Checking Contains before indexing lets a document type that lacks the field fall
                // back to false instead of reading an absent entry.
                if (belegartEk1 == null || !belegartEk1.UserDefinedFields.Contains(field))
                {
                    return false;
                }
                else
                {
                    return ConversionHelper.ToBoolean(belegartEk1.UserDefinedFields[field].Value);
                }

            case Erfassungsart.Verkauf:
                var belegartVk1 = BelegartenData.GetVk(mandant, kennzeichen, false);
                if (belegartVk1 == null || !belegartVk1.UserDefinedFields.Contains(field))
                {
                    return false;
                }

                return ConversionHelper.ToBoolean(belegartVk1.UserDefinedFields[field].Value);
        }

        return false;
    }

    /// <summary>
    /// Same lookup as GetValueBool, but it converts with ConversionHelper.ToInt16 and falls back to
    /// 0; its result is the raw number that VerleihungBewegungWirkung casts.
    /// </summary>
    private static short GetValueInt16(
        Mandant mandant,
        string kennzeichen,
        Erfassungsart erfassungsart,
        string field
    )
    {
        if (mandant == null)
        {
            return 0;
        }

        // Only Einkauf and Verkauf are handled; any other Erfassungsart skips the switch and
        // reaches the final return 0.
        switch (erfassungsart)
        {
            case Erfassungsart.Einkauf:
                var belegartEk1 = BelegartenData.GetEk(mandant, kennzeichen, false);
                if (belegartEk1 == null || !belegartEk1.UserDefinedFields.Contains(field))
                {
                    return 0;
                }
                else
                {
                    return ConversionHelper.ToInt16(belegartEk1.UserDefinedFields[field].Value);
                }

            case Erfassungsart.Verkauf:
                var belegartVk1 = BelegartenData.GetVk(mandant, kennzeichen, false);
                if (belegartVk1 == null || !belegartVk1.UserDefinedFields.Contains(field))
                {
                    return 0;
                }

                return ConversionHelper.ToInt16(belegartVk1.UserDefinedFields[field].Value);
        }

        return 0;
    }

    /// <summary>
    /// Int32 variant of the same pattern, falling back to 0 on every miss.
    /// </summary>
    private static int GetValueInt32(
        Mandant mandant,
        string kennzeichen,
        Erfassungsart erfassungsart,
        string field
    )
    {
        if (mandant == null)
        {
            return 0;
        }

        switch (erfassungsart)
        {
            case Erfassungsart.Einkauf:
                var belegartEk1 = BelegartenData.GetEk(mandant, kennzeichen, false);
                if (belegartEk1 == null || !belegartEk1.UserDefinedFields.Contains(field))
                {
                    return 0;
                }
                else
                {
                    return ConversionHelper.ToInt32(belegartEk1.UserDefinedFields[field].Value);
                }

            case Erfassungsart.Verkauf:
                var belegartVk1 = BelegartenData.GetVk(mandant, kennzeichen, false);
                if (belegartVk1 == null || !belegartVk1.UserDefinedFields.Contains(field))
                {
                    return 0;
                }

                return ConversionHelper.ToInt32(belegartVk1.UserDefinedFields[field].Value);
        }

        return 0;
    }

    /// <summary>
    /// String variant of the same pattern; unlike the numeric readers, it signals every miss with
    /// null rather than a default value.
    /// </summary>
    private static string GetValueString(
        Mandant mandant,
        string kennzeichen,
        Erfassungsart erfassungsart,
        string field
    )
    {
        if (mandant == null)
        {
            return null;
        }

        switch (erfassungsart)
        {
            case Erfassungsart.Einkauf:
                var belegartEk1 = BelegartenData.GetEk(mandant, kennzeichen, false);
                if (belegartEk1 == null || !belegartEk1.UserDefinedFields.Contains(field))
                {
                    return null;
                }
                else
                {
                    return ConversionHelper.ToString(belegartEk1.UserDefinedFields[field].Value);
                }

            case Erfassungsart.Verkauf:
                var belegartVk1 = BelegartenData.GetVk(mandant, kennzeichen, false);
                if (belegartVk1 == null || !belegartVk1.UserDefinedFields.Contains(field))
                {
                    return null;
                }

                return ConversionHelper.ToString(belegartVk1.UserDefinedFields[field].Value);
        }

        return null;
    }
}
