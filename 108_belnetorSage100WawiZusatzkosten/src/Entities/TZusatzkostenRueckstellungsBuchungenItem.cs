/*
 * Extends a provision-posting entity with four extra columns, and each setter marks Dirty only on
 * a real change. The constructors and CopyFrom overloads write the extra fields directly,
 * bypassing the setters, and finish by taking Dirty from the source. A derived source copies all
 * four extra fields. A base source contributes only its Id, stored as RueckstellungsBuchungsId.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class TZusatzkostenRueckstellungsBuchungenItem : ZusatzkostenRueckstellungsBuchungenItem
{
    private int _rueckstellungsBuchungsId;
    private int _connId;
    private int _zusatzkostenErfassungId;
    private int _buchungserfassungTan;

    public TZusatzkostenRueckstellungsBuchungenItem()
    {
    }

    public TZusatzkostenRueckstellungsBuchungenItem(ZusatzkostenRueckstellungsBuchungenItem rueckstellungsBuchung)
        : this()
    {
        CopyFrom(rueckstellungsBuchung, false);
    }

    public TZusatzkostenRueckstellungsBuchungenItem(TZusatzkostenRueckstellungsBuchungenItem rueckstellungsBuchung)
        : this()
    {
        CopyFrom(rueckstellungsBuchung, false);
    }

    #region Properties

    [SqlColumnNameProperty("RueckstellungsBuchungsID")]
    public int RueckstellungsBuchungsId
    {
        get => _rueckstellungsBuchungsId;

        set
        {
            if (Equals(value, _rueckstellungsBuchungsId)) return;
            _rueckstellungsBuchungsId = value;
            Dirty = true;
        }
    }

    [SqlColumnNameProperty("ConnID")]
    public int ConnId
    {
        get => _connId;

        set
        {
            if (Equals(value, _connId)) return;
            _connId = value;
            Dirty = true;
        }
    }

    [SqlColumnNameProperty("ZusatzkostenErfassungID")]
    public int ZusatzkostenErfassungId
    {
        get => _zusatzkostenErfassungId;

        set
        {
            if (Equals(value, _zusatzkostenErfassungId)) return;
            _zusatzkostenErfassungId = value;
            Dirty = true;
        }
    }

    public int BuchungserfassungTan
    {
        get => _buchungserfassungTan;

        set
        {
            if (Equals(value, _buchungserfassungTan)) return;
            _buchungserfassungTan = value;
            Dirty = true;
        }
    }

    #endregion

    #region CopyFrom

    /// <summary>
    /// Hides the base CopyFrom, so a call through a base-typed reference runs only the base
    /// version. With copyId the own Id becomes 0 and the source Id is moved into
    /// RueckstellungsBuchungsId. The other three extra fields keep their current values.
    /// </summary>
    public new void CopyFrom(ZusatzkostenRueckstellungsBuchungenItem item, bool copyId)
    {
        base.CopyFrom(item, copyId);

        var item1 = (ZusatzkostenRueckstellungsBuchungenItem)item;

        // noch zusätzlich da wir wieder die basisklasse typen
        if (copyId)
            SetId(0);

        _rueckstellungsBuchungsId = item1.Id;
        // Assigned last, so the result reports the source's change state regardless of what the
        // earlier steps did to Dirty.
        Dirty = item1.Dirty;
    }

    public void CopyFrom(TZusatzkostenRueckstellungsBuchungenItem item, bool copyId)
    {
        base.CopyFrom(item, copyId);

        var item1 = (TZusatzkostenRueckstellungsBuchungenItem)item;

        // With copyId the source Id is taken over unchanged, in contrast to the base-type
        // overload, which resets it to 0.
        if (copyId)
            SetId(item1.Id);

        _rueckstellungsBuchungsId = item1.RueckstellungsBuchungsId;
        _connId = item1.ConnId;
        _zusatzkostenErfassungId = item1.ZusatzkostenErfassungId;
        _buchungserfassungTan = item1.BuchungserfassungTan;
        Dirty = item1.Dirty;
    }
    #endregion
}
