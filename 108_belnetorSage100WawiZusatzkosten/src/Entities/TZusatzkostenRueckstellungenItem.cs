/*
 * Extends a provision entity with four extra columns and keeps its Dirty flag in step: each setter
 * marks Dirty only when the value really changes. The constructors and CopyFrom overloads fill the
 * extra fields directly, bypassing the setters, and finally take Dirty from the source. Passing a
 * derived instance picks the overload that copies all four extra fields. Passing a base instance
 * keeps only its Id, as RueckstellungsId.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class TZusatzkostenRueckstellungenItem : ZusatzkostenRueckstellungenItem
{
    private int _rueckstellungsId;
    private int _connId;
    private int _zusatzkostenErfassungId;
    private int _buchungserfassungTan;


    public TZusatzkostenRueckstellungenItem()
    {
    }

    public TZusatzkostenRueckstellungenItem(ZusatzkostenRueckstellungenItem rueckstellung)
        : this()
    {
        CopyFrom(rueckstellung, false);
    }

    public TZusatzkostenRueckstellungenItem(TZusatzkostenRueckstellungenItem rueckstellung)
        : this()
    {
        CopyFrom(rueckstellung, false);
    }


    #region Properties 

    [SqlColumnNameProperty("RueckstellungsID")]
    public int RueckstellungsId
    {
        get => _rueckstellungsId;

        set
        {
            if (Equals(value, _rueckstellungsId)) return;
            _rueckstellungsId = value;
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
    /// Hides the base CopyFrom rather than overriding it, so a call through a base-typed reference
    /// runs only the base version. With copyId the own Id is set to 0 and the source Id goes into
    /// RueckstellungsId instead. ConnId, ZusatzkostenErfassungId and BuchungserfassungTan are left
    /// unchanged.
    /// </summary>
    public new void CopyFrom(ZusatzkostenRueckstellungenItem item, bool copyId)
    {
        base.CopyFrom(item, copyId);

        // noch zusätzlich da wir wieder die basisklasse typen
        if (copyId)
            SetId(0);

        _rueckstellungsId = item.Id;
        // Set last, so the copy ends with the source's flag, whatever base.CopyFrom or SetId left
        // in Dirty.
        Dirty = item.Dirty;
    }

    public void CopyFrom(TZusatzkostenRueckstellungenItem item, bool copyId)
    {
        base.CopyFrom(item, copyId);

        // Here the source Id is kept as the own Id, unlike the base-type overload, which sets it
        // to 0.
        if (copyId)
            SetId(item.Id);

        _rueckstellungsId = item.RueckstellungsId;
        _connId = item.ConnId;
        _zusatzkostenErfassungId = item.ZusatzkostenErfassungId;
        _buchungserfassungTan = item.BuchungserfassungTan;
        Dirty = item.Dirty;
    }
    #endregion
}
