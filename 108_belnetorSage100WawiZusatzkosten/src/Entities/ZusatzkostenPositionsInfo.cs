/*
 * Captures a snapshot of a document position's identifying keys, handles and display data.
 * Initialize first makes sure the position has a GUID-based key, storing a new one on the position
 * itself if none exists, and then copies the values. The two Equals methods compare snapshots
 * field by field.
 */
using System;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class ZusatzkostenPositionsInfo
{
    public ZusatzkostenPositionsInfo()
    {
    }

    public ZusatzkostenPositionsInfo(BelegPosition position)
        : this()
    {
        if (position == null)
            throw new ArgumentNullException("position");

        Initialize(position);
    }

    public string PosKeyGuid { get; set; }

    public string PosKey { get; set; }

    public string PosKeyWithoutNewHandle { get; set; }

    public int PosHandle { get; set; }

    public int PosHandleNew { get; set; }

    public int PosHandleReferenz { get; set; }

    public string Position { get; set; }

    public string Artikelnummer { get; set; }

    public string Bezeichnung1 { get; set; }
    
    public void Initialize(BelegPosition position)
    {
        if (position == null)
            throw new ArgumentNullException("position");

        // This changes the position itself: a blank key is replaced by a fresh GUID string. The
        // key is read back afterwards, so later snapshots of the same position get the same
        // PosKeyGuid.
        if (string.IsNullOrWhiteSpace(BasicFunctions.GetBelegPositionKey(position)))
            BasicFunctions.SetBelegPositionKey(position, Guid.NewGuid().ToString());

        PosKeyGuid = BasicFunctions.GetBelegPositionKey(position);
        PosKey = position.CollectionKey;
        PosKeyWithoutNewHandle = position.CollectionKeyWithoutNewHandle;

        PosHandle = position.Handle;
        PosHandleNew = position.HandleNew;
        PosHandleReferenz = position.HandleReferenz;

        Position = position.Positionsnummer;
        Artikelnummer = position.Artikelnummer;
        Bezeichnung1 = position.Bezeichnung1;
    }

    /// <summary>
    /// Two nulls or the same reference are equal, and exactly one null is not. Otherwise the
    /// instance Equals decides.
    /// </summary>
    public static bool Equals(ZusatzkostenPositionsInfo objA, ZusatzkostenPositionsInfo objB)
    {
        if (ReferenceEquals(objA, objB))
            return true;

        if (objA is null || objB is null)
            return false;

        return objA.Equals(objB);
    }

    /// <summary>
    /// Strings compare case-insensitively with the invariant culture, so 'a1' equals 'A1', while
    /// handles must match exactly. This overload overrides neither object.Equals nor GetHashCode,
    /// so hash-based collections still compare snapshots by reference.
    /// </summary>
    public bool Equals(ZusatzkostenPositionsInfo source)
    {
        if (source is null)
            return false;

        if (ReferenceEquals(this, source))
            return true;

        if (!string.Equals(PosKeyGuid, source.PosKeyGuid, StringComparison.InvariantCultureIgnoreCase))
            return false;

        if (!string.Equals(PosKey, source.PosKey, StringComparison.InvariantCultureIgnoreCase))
            return false;

        if (!string.Equals(PosKeyWithoutNewHandle, source.PosKeyWithoutNewHandle, StringComparison.InvariantCultureIgnoreCase))
            return false;

        if (PosHandle != source.PosHandle)
            return false;

        if (PosHandleNew != source.PosHandleNew)
            return false;

        if (PosHandleReferenz != source.PosHandleReferenz)
            return false;

        if (!string.Equals(Position, source.Position, StringComparison.InvariantCultureIgnoreCase))
            return false;

        if (!string.Equals(Artikelnummer, source.Artikelnummer, StringComparison.InvariantCultureIgnoreCase))
            return false;

        if (!string.Equals(Bezeichnung1, source.Bezeichnung1, StringComparison.InvariantCultureIgnoreCase))
            return false;

        return true;
    }
}
