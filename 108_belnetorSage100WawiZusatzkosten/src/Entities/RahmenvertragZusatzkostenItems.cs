/*
 * Dictionary of additional-cost entries keyed by their slot number in a framework contract's
 * user-defined fields. ReadFromRahmenvertrag rebuilds the whole content from those fields, and Add
 * guards the key.
 */
using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class RahmenvertragZusatzkostenItems : Dictionary<short, RahmenvertragZusatzkostenItem>
{
    public new void Add(short key, RahmenvertragZusatzkostenItem value)
    {
        // Slot numbers start at 1, so zero or negative keys are rejected. The exception type is
        // ArgumentNullException even though the key is a value.
        if (key <= 0)
            throw new ArgumentNullException("key");

        base.Add(key, value);
    }

    public void ReadFromRahmenvertrag(Mandant man, RahmenvertragItem rav)
    {
        try
        {
            // Cleared first, so each read replaces the content rather than merging into it. If an
            // exception follows, the dictionary holds only the slots read so far.
            Clear();

            // Slots are probed from 1 up to the total number of user fields, so slot p is seen
            // only if p does not exceed that count. For p = 2 the names are USER_Zk2Kostenart,
            // USER_Zk2Betrag and USER_Zk2Prozentsatz. All three must exist and the cost type must
            // not be blank, otherwise the slot is skipped.
            for (int p = 1; p <= rav.UserDefinedFields.Count; p++)
            {
                string key = string.Format("USER_Zk{0}Kostenart", p.ToString());
                if (rav.UserDefinedFields.Contains(key))
                {
                    var key1 = string.Format("USER_Zk{0}Betrag", p.ToString());
                    var key2 = string.Format("USER_Zk{0}Prozentsatz", p.ToString());

                    if (rav.UserDefinedFields.Contains(key1) && rav.UserDefinedFields.Contains(key2))
                    {
                        var kostenart = ConversionHelper.ToString(rav.UserDefinedFields[key].Value);
                        var betrag = ConversionHelper.ToDecimal(rav.UserDefinedFields[key1].Value);
                        var prozentsatz = ConversionHelper.ToDecimal(rav.UserDefinedFields[key2].Value);

                        if (!string.IsNullOrWhiteSpace(kostenart))
                        {
                            var item = new RahmenvertragZusatzkostenItem(kostenart, betrag, prozentsatz);
                            Add(Convert.ToInt16(p), item);
                        }
                    }
                }
            }
        }
        catch (Exception ex)
        {
            // Logged and then rethrown with a bare throw, so the caller still gets the original
            // exception and stack trace.
            TraceLog.LogException(ex);
            throw;
        }
    }
}
