/*
 * Turns one stored analysis characteristic of a production-order line into display strings for
 * actual value, target value and the lower and upper tolerance. The constructors chain from the
 * mandant-and-base-item overload to the mandant overload and then to the parameterless one. So the
 * bag and form mode are set first, then user-defined fields are loaded, and only then are the base
 * item's properties copied in. FillValues picks the date, text or numeric source values either
 * from the characteristic's type or, when there is no type, from which values are filled. It then
 * puts the actual-value operator in front of the actual value.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;

public class PpsFaBelegePositionenAnalysenMerkmaleItem : global::belnetor.RENROZO.ChargenAnalysen.Entities.PpsFaBelegePositionenAnalysenMerkmaleItem
{
    /// <summary>
    /// Set in the parameterless constructor; the Bag getter creates a new one if this field is ever
    /// null.
    /// </summary>
    private ParameterBag _bag;

    public PpsFaBelegePositionenAnalysenMerkmaleItem()
    {
        _bag = new ParameterBag();
        // Every constructor reaches this through chaining, so each new instance starts in
        // production-order mode.
        FormMode = ChargenAnalysenEnum.FormModesAnalysenmerkmale.PpsFertigungsauftrag;
    }

    public PpsFaBelegePositionenAnalysenMerkmaleItem(Mandant man, global::belnetor.RENROZO.ChargenAnalysen.Entities.PpsFaBelegePositionenAnalysenMerkmaleItem baseItem)
        : this(man)
    {
        // Runs after this(man) has loaded user-defined fields, so the copied base values are
        // applied last.
        ReflectionHelper.CopyProperties(baseItem, this);
    }

    public PpsFaBelegePositionenAnalysenMerkmaleItem(Mandant man)
        : this()
    {
        // Loads the user-defined field definitions through the mandant's main device connection
        // and its current transaction.
        InitUserFields(man);
    }

    [SqlIgnoreProperty]
    public ParameterBag Bag
    {
        get
        {
            // Creates the bag on first access if it is missing, so callers always get a non-null
            // bag.
            return _bag ?? (_bag = new ParameterBag());
        }
    }

    [SqlIgnoreProperty]
    public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode { get; set; }

    /// <summary>
    /// Formats this instance's own typed values into its string properties.
    /// </summary>
    public void FillValues(bool useInvariantCulture)
    {
        FillValues(this, useInvariantCulture);
    }

    /// <summary>
    /// The item argument supplies only the source values; the type and decimal places always come
    /// from this instance's AnalysenMerkmal, and the results are written to this instance.
    /// </summary>
    public void FillValues(global::belnetor.RENROZO.ChargenAnalysen.Entities.PpsFaBelegePositionenAnalysenMerkmaleItem item, bool useInvariantCulture)
    {
        // With a known characteristic type, that type alone picks which group of stored values is
        // shown.
        if (AnalysenMerkmal?.Type != null)
        {
            var comboBoxMode = AnalysenMerkmal.ComboBoxMode;

            switch (AnalysenMerkmal.Type)
            {
                case UserDefinedFieldTypEnum.Date:
                    // Date values are formatted with the characteristic's type, decimal places and
                    // chosen culture.
                    Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks,  useInvariantCulture);
                    ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                    break;
                case UserDefinedFieldTypEnum.FreitextMemo:
                    // Memo text is copied as it is, with no formatting.
                    Istwert = item.IstwertText;
                    Sollwert = item.SollwertText;
                    ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                    ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                    break;
                default:
                    // Every other type reads the numeric values and passes the characteristic's
                    // own type to the formatter.
                    Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                    break;
            }
        }
        else
        {
            //falls merkmal nicht mehr vorhanden wird versucht den typ anhand der eingetragenden daten zu erkennen 
            
            var hasNumValues = item.IstwertNum.HasValue || item.SollwertNum.HasValue || item.ToleranzAbsolutMinNum.HasValue || item.ToleranzAbsolutMaxNum.HasValue;
            // A date counts only if it is present and passes IsValidDateTime, so filled but
            // invalid dates do not make this true.
            var hasDateValues = (item.IstwertDate.HasValue && item.IstwertDate.Value.IsValidDateTime()) ||
                                (item.SollwertDate.HasValue && item.SollwertDate.Value.IsValidDateTime()) ||
                                (item.ToleranzAbsolutMinDate.HasValue && item.ToleranzAbsolutMinDate.Value.IsValidDateTime()) ||
                                (item.ToleranzAbsolutMaxDate.HasValue && item.ToleranzAbsolutMaxDate.Value.IsValidDateTime());
            var hasTextValues = !string.IsNullOrEmpty(item.IstwertText) || !string.IsNullOrEmpty(item.SollwertText) || !string.IsNullOrEmpty(item.ToleranzAbsolutMinText) || !string.IsNullOrEmpty(item.ToleranzAbsolutMaxText);

            // Numbers win over dates and dates over text; for example IstwertNum 5 with
            // SollwertText "x" takes this branch and the text is ignored.
            if (hasNumValues)
            {
                // Without a type the numbers are formatted as Decimal, and decimal places still
                // come from AnalysenMerkmal if it exists.
                Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
            }
            else if (hasDateValues)
            {
                Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertDate, UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
                Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertDate, UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
                ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate,  UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
                ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate, UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
            }
            else if(hasTextValues)
            {
                // Text values are copied as they are, as in the memo case above.
                Istwert = item.IstwertText;
                Sollwert = item.SollwertText;
                ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
            }
            else 
            {
                // Nothing is filled, so the empty numeric values are passed to the Decimal
                // formatter.
                Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
            }
           
        }

        // Only the actual value gets an operator, and an empty operator or "=" adds nothing.
        if (!string.IsNullOrEmpty(item.IstwertOperator) && !string.Equals(item.IstwertOperator, "="))
        {
            // For example, operator "<" and a formatted Istwert "5,0" give "< 5,0".
            Istwert = $"{item.IstwertOperator} {Istwert}";
        }
    }

    public PpsFaBelegePositionenAnalysenMerkmaleItem Clone()
    {
        // MemberwiseClone makes a shallow copy, so the clone shares the same _bag object and any
        // other referenced objects with the original.
        return (PpsFaBelegePositionenAnalysenMerkmaleItem)MemberwiseClone();
    }

    private void InitUserFields(Mandant man)
    {
        // Field definitions are looked up by UserDefinedFieldsClassName on the mandant's live
        // connection and transaction.
        UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                                                                      UserDefinedFieldsClassName);
    }
}
