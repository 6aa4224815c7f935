/*
 * Editable master record of an additional-cost type for one mandant, with change tracking through
 * Dirty. A new instance starts dirty, and every setter compares the old and new value and sets
 * Dirty only on a real change. Initialize and CopyFrom, by contrast, write the fields directly:
 * Initialize leaves the flag alone and CopyFrom takes it over from the source. The static Equals
 * compares content, Clone copies and ToString renders the main settings. Dispose holds no
 * resources and only records that it ran.
 */
using System;
using belnetor.Shared.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using static belnetor.Sage100.Wawi.Zusatzkosten.ZkEnum;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class ZusatzkostenArtItem : IDisposable
{
    private bool _disposed;

    private short _mandantId;

    private string _kostenart;

    private string _bezeichnung;

    private ZusatzkostenUmlageverfahren _umlageverfahren;

    private ZusatzkostenPreisfindung _preisfindung;

    private ZusatzkostenZuordnungsarten _zuordnungsart;

    private short _prioritaet;

    private decimal _mindestgewichtVE;

    private string _sachkonto;

    private string _gegenkonto;

    private bool _mitRueckstellung;

    private int _zusatzkostenBereichId;

    private string _artikelnummer;

    private string _rechnungskostenart;

    private bool _aktiv;

    private string _memo;

    /// <summary>
    /// Starts true from the constructor, so a freshly built item counts as changed until a caller
    /// resets Dirty, for instance after loading or saving.
    /// </summary>
    private bool _dirty;

    public ZusatzkostenArtItem()
    {
        _dirty = true;
    }

    public ZusatzkostenArtItem(short mandantId) : this()
    {
        Initialize(mandantId);
    }

    public ZusatzkostenArtItem(short mandantId, ZusatzkostenArtItem otherItem) : this()
    {
        Initialize(mandantId);
        CopyFrom(otherItem);
    }

    #region Properties

    /// <summary>
    /// Marked SqlIgnoreProperty, so it is object state rather than a column. This setter assigns
    /// without checking for a change.
    /// </summary>
    [SqlIgnoreProperty]
    public bool Dirty
    {
        get => _dirty;
        set => _dirty = value;
    }

    /// <summary>
    /// The attribute maps this property to the column name Mandant.
    /// </summary>
    [SqlColumnNameProperty("Mandant")]
    public short MandantId
    {
        get => _mandantId;

        set
        {
            // The comparison runs through object.Equals on boxed values, so an equal value returns
            // early and leaves Dirty untouched. The same pattern guards every setter below.
            if (Equals(value, _mandantId)) return;
            _mandantId = value;
            _dirty = true;
        }
    }

    public string Kostenart
    {
        get => _kostenart;

        set
        {
            // String values compare ordinally and case-sensitively, so changing 'abc' to 'ABC'
            // counts as a change and marks the item dirty.
            if (Equals(value, _kostenart)) return;
            _kostenart = value;
            _dirty = true;
        }
    }

    public string Bezeichnung
    {
        get => _bezeichnung;

        set
        {
            if (Equals(value, _bezeichnung)) return;
            _bezeichnung = value;
            _dirty = true;
        }
    }

    public ZusatzkostenUmlageverfahren Umlageverfahren
    {
        get => _umlageverfahren;

        set
        {
            if (Equals(_umlageverfahren, value)) return;
            _umlageverfahren = value;
            _dirty = true;
        }
    }

    public ZusatzkostenPreisfindung Preisfindung
    {
        get => _preisfindung;

        set
        {
            if (Equals(_preisfindung, value)) return;
            _preisfindung = value;
            _dirty = true;
        }
    }

    public ZusatzkostenZuordnungsarten Zuordnungsart
    {
        get => _zuordnungsart;

        set
        {
            if (Equals(_zuordnungsart, value)) return;
            _zuordnungsart = value;
            _dirty = true;
        }
    }

    public short Prioritaet
    {
        get => _prioritaet;

        set
        {
            if (Equals(_prioritaet, value)) return;
            _prioritaet = value;
            _dirty = true;
        }
    }

    public decimal MindestgewichtVE
    {
        get => _mindestgewichtVE;

        set
        {
            // decimal.Equals compares by value and ignores scale, so setting 1.00 over 1.0 does
            // not mark the item dirty.
            if (decimal.Equals(_mindestgewichtVE, value)) return;
            _mindestgewichtVE = value;
            _dirty = true;
        }
    }

    public string Sachkonto
    {
        get => _sachkonto;

        set
        {
            if (Equals(value, _sachkonto)) return;
            _sachkonto = value;
            _dirty = true;
        }
    }

    public string Gegenkonto
    {
        get => _gegenkonto;
        set
        {
            if (Equals(value, _gegenkonto)) return;
            _gegenkonto = value;
            _dirty = true;
        }
    }

    public bool MitRueckstellung
    {
        get => _mitRueckstellung;

        set
        {
            if (Equals(value, _mitRueckstellung)) return;
            _mitRueckstellung = value;
            _dirty = true;
        }
    }

    public string Artikelnummer
    {
        get => _artikelnummer;

        set
        {
            if (Equals(value, _artikelnummer)) return;
            _artikelnummer = value;
            _dirty = true;
        }
    }

    [SqlColumnNameProperty("ZusatzkostenBereichID")]
    public int ZusatzkostenBereichId
    {
        get => _zusatzkostenBereichId;

        set
        {
            if (Equals(_zusatzkostenBereichId, value)) return;
            _zusatzkostenBereichId = value;
            _dirty = true;
        }
    }

    public string Rechnungskostenart
    {
        get => _rechnungskostenart;

        set
        {
            if (Equals(value, _rechnungskostenart)) return;
            _rechnungskostenart = value;
            _dirty = true;
        }
    }

    public bool Aktiv
    {
        get => _aktiv;

        set
        {
            if (Equals(value, _aktiv)) return;
            _aktiv = value;
            _dirty = true;
        }
    }

    public string Memo
    {
        get => _memo;

        set
        {
            if (Equals(value, _memo)) return;
            _memo = value;
            _dirty = true;
        }
    }

    #endregion

    /// <summary>
    /// MemberwiseClone copies every field, including Dirty and the disposed flag. Since all fields
    /// are value types, enums or immutable strings, the copy shares no mutable state with the
    /// original.
    /// </summary>
    public ZusatzkostenArtItem Clone()
    {
        return (ZusatzkostenArtItem)MemberwiseClone();
    }

    /// <summary>
    /// Compares content, not identity. Two nulls or the same reference are equal, and exactly one
    /// null is not. Otherwise every property except Dirty must match, with strings compared
    /// ordinally and case-sensitively. Inside this class, Equals(a, b) with two items resolves to
    /// this method.
    /// </summary>
    public static bool Equals(ZusatzkostenArtItem objA, ZusatzkostenArtItem objB)
    {
        if (ReferenceEquals(objA, objB))
            return true;

        if (objA == null && objB != null)
            return false;

        if (objA != null && objB == null)
            return false;

        if (!Equals(objA.MandantId, objB.MandantId))
            return false;

        if (!string.Equals(objA.Kostenart, objB.Kostenart))
            return false;

        if (!string.Equals(objA.Bezeichnung, objB.Bezeichnung))
            return false;

        if (!Equals(objA.Umlageverfahren, objB.Umlageverfahren))
            return false;

        if (!Equals(objA.Preisfindung, objB.Preisfindung))
            return false;

        if (!Equals(objA.Zuordnungsart, objB.Zuordnungsart))
            return false;

        if (!Equals(objA.Prioritaet, objB.Prioritaet))
            return false;

        if (!decimal.Equals(objA.MindestgewichtVE, objB.MindestgewichtVE))
            return false;

        if (!string.Equals(objA.Sachkonto, objB.Sachkonto))
            return false;

        if (!string.Equals(objA.Gegenkonto, objB.Gegenkonto))
            return false;

        if (!Equals(objA.MitRueckstellung, objB.MitRueckstellung))
            return false;

        if (!Equals(objA.ZusatzkostenBereichId, objB.ZusatzkostenBereichId))
            return false;

        if (!string.Equals(objA.Artikelnummer, objB.Artikelnummer))
            return false;

        if (!string.Equals(objA.Rechnungskostenart, objB.Rechnungskostenart))
            return false;

        if (!Equals(objA.Aktiv, objB.Aktiv))
            return false;

        if (!string.Equals(objA.Memo, objB.Memo))
            return false;

        return true;
    }

    /// <summary>
    /// Writes the fields directly, so Dirty stays as it was. It sets neutral enum defaults, zero
    /// priority and minimum weight, and Aktiv true. Strings, accounts, the area id and the
    /// provision flag are left untouched.
    /// </summary>
    public void Initialize(short mandantId)
    {
        _mandantId = mandantId;

        _umlageverfahren = ZusatzkostenUmlageverfahren.KeineUmlage;
        _preisfindung = ZusatzkostenPreisfindung.KeinePreisfindung;
        _zuordnungsart = ZusatzkostenZuordnungsarten.KeineZuordnung;
        _prioritaet = 0;
        _mindestgewichtVE = 0;
        _aktiv = true;
    }

    /// <summary>
    /// Takes over every persisted field and the source's Dirty flag by direct assignment, skipping
    /// the setters' change checks. The disposed flag is not copied. A null source throws
    /// NullReferenceException.
    /// </summary>
    public void CopyFrom(ZusatzkostenArtItem otherItem)
    {
        _mandantId = otherItem.MandantId;
        _kostenart = otherItem.Kostenart;
        _bezeichnung = otherItem.Bezeichnung;

        _umlageverfahren = otherItem.Umlageverfahren;
        _preisfindung = otherItem.Preisfindung;
        _zuordnungsart = otherItem.Zuordnungsart;
        _prioritaet = otherItem.Prioritaet;
        _mindestgewichtVE = otherItem.MindestgewichtVE;

        _sachkonto = otherItem.Sachkonto;
        _gegenkonto = otherItem.Gegenkonto;

        _mitRueckstellung = otherItem.MitRueckstellung;

        _zusatzkostenBereichId = otherItem.ZusatzkostenBereichId;

        _rechnungskostenart = otherItem.Rechnungskostenart;
        _artikelnummer = otherItem.Artikelnummer;

        _mindestgewichtVE = otherItem.MindestgewichtVE;
        
        _mitRueckstellung = otherItem.MitRueckstellung;

        _aktiv = otherItem.Aktiv;

        _memo = otherItem.Memo;

        _dirty = otherItem.Dirty;
    }

    /// <summary>
    /// For an item that has only run Initialize, the null strings print empty, e.g. "Kostenart: ''
    /// (); ZkBereichId: '0'; Umlageverfahren 'KeineUmlage'; Preisfindung 'KeinePreisfindung'; ...",
    /// with enum values shown by name.
    /// </summary>
    public override string ToString()
    {
        return string.Format("Kostenart: '{0}' ({1}); ZkBereichId: '{2}'; Umlageverfahren '{3}'",
            _kostenart, _bezeichnung, _zusatzkostenBereichId, _umlageverfahren)
            + string.Format("; Preisfindung '{0}'; Zuordnungsart '{1}'; Prio '{2}'; MindestgewichtVE '{3}'",
            _preisfindung, _zuordnungsart, _prioritaet, _mindestgewichtVE);
    }

    #region IDisposable Members


    /// <summary>
    /// Only records that Dispose ran, so repeated calls do nothing further. No field is cleared and
    /// the item stays usable.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
        // Check to see if Dispose has already been called.
        if (_disposed) return;

        // Note disposing has been done.
        _disposed = true;
    }
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    #endregion
}
