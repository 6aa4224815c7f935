/*
 * Identifies one Beleg or Beleg position by Mandant, ReferenzTyp, ReferenzBelId and
 * ReferenzBelPosId, with ReferenzWirkung, ReferenzBelegnummer and ReferenzText as extra data.
 * Constructors fill fields directly, so a new instance has Dirty false, and only the property
 * setters raise it. ReferenzKey joins type, BelId and BelPosId into a colon-separated string.
 * ZusatzkostenReferenzCollection keys items by CollectionKey instead. The equality methods get
 * stricter step by step, and all compare the type case-insensitively.
 */
using System;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    public class ZusatzkostenReferenz
    {
        #region Fields
        private short _mandant;
        private string _collectionKey;
        private string _referenzTyp;
        private int _referenzBelPosId;
        private int _referenzBelId;
        private short _referenzWirkung;
        private string _referenzBelegnummer;
        private string _referenzText;
        private bool _dirty;
        #endregion //Fields

        #region Constructor
        public ZusatzkostenReferenz()
        {

        }
        /// <summary>
        /// Writes fields directly, so Dirty stays false; ReferenzBelPosId keeps 0 unless a
        /// four-argument constructor sets it.
        /// </summary>
        public ZusatzkostenReferenz(short mandantId, string typ, int belId)
            : this()
        {
            _mandant = mandantId;
            _referenzTyp = typ;
            _referenzBelId = belId;
        }
        public ZusatzkostenReferenz(short mandantId, Erfassungsart erfassungsart, int belId)
            : this()
        {
            _mandant = mandantId;
            // Only Erfassungsart.EK_Beleg maps to "EK"; every other value becomes "VK".
            if (erfassungsart == Erfassungsart.EK_Beleg)
                _referenzTyp = "EK";
            else
                _referenzTyp = "VK";
            _referenzBelId = belId;
        }
        /// <summary>
        /// Takes the Beleg's Erfassungsart, and the value GetHandleOrHandleNew returns becomes
        /// ReferenzBelId; BelPosId stays 0, and beleg must not be null because it is dereferenced
        /// here.
        /// </summary>
        public ZusatzkostenReferenz(short mandantId, Beleg beleg)
            : this(mandantId, beleg.Erfassungsart, beleg.GetHandleOrHandleNew())
        {
        } // public ZusatzkostenReferenz(short mandantId, Beleg beleg)
        /// <summary>
        /// For a position, BelegHandleNew becomes ReferenzBelId and the position's
        /// GetHandleOrHandleNew becomes ReferenzBelPosId.
        /// </summary>
        public ZusatzkostenReferenz(short mandantId, BelegPosition pos)
            : this(mandantId, pos.Erfassungsart, pos.BelegHandleNew, pos.GetHandleOrHandleNew())
        {
        } // public ZusatzkostenReferenz(short mandantId, BelegPosition pos)
        /// <summary>
        /// Runs the three-argument constructor first, then adds the position id.
        /// </summary>
        public ZusatzkostenReferenz(short mandantId, string typ, int belId, int belPosId)
            : this(mandantId, typ, belId)
        {
            _referenzBelPosId = belPosId;
        }
        public ZusatzkostenReferenz(short mandantId, Erfassungsart erfassungsart, int belId, int belPosId)
            : this(mandantId, erfassungsart, belId)
        {
            _referenzBelPosId = belPosId;
        } // public ZusatzkostenReferenz(short mandantId, Erfassungsart erfassungsart, int belId, int belPosId)

        /// <summary>
        /// Counts a reference as empty when it is null, or when it has no type and both ids are 0;
        /// Mandant, Wirkung, Belegnummer and Text are ignored. Example: Mandant 3 with type "" and
        /// both ids 0 gives true, while type "EK" alone gives false.
        /// </summary>
        public static bool IsNullOrEmpty(ZusatzkostenReferenz zr)
        {
            if (zr == null)
                return (true);
            if (!string.IsNullOrEmpty(zr.ReferenzTyp))
                return (false);
            if (zr.ReferenzBelPosId != 0)
                return (false);
            if (zr.ReferenzBelId != 0)
                return (false);
            return (true);
        } // public static bool IsNullOrEmpty(ZusatzkostenReferenz zr)

        public static string GetReferenzKey(ZusatzkostenReferenz zr)
        {
            // A null reference throws ArgumentNullException; otherwise the call delegates to the
            // three-value overload.
            if (zr == null)
                throw (new ArgumentNullException("zr"));
            return GetReferenzKey(zr.ReferenzTyp, zr.ReferenzBelId, zr.ReferenzBelPosId);
        } // public static string GetReferenzKey(ZusatzkostenReferenz zr)
        public static string GetReferenzKey(string referenzTyp, int referenzBelId, int referenzBelPosId)
        {
            // A null, empty or whitespace-only type throws, so every key starts with visible text.
            if (string.IsNullOrWhiteSpace(referenzTyp))
                throw (new ArgumentNullException("referenzTyp"));
            // string.Join formats the ints with ToString, so "EK", 12, 0 gives "EK:12:0".
            return (string.Join(":", referenzTyp, referenzBelId, referenzBelPosId));
        } // public static string GetReferenzKey(string referenzTyp, int referenzBelId, int referenzBelPosId)
        #endregion //Constructor

        #region Properties
        /// <summary>
        /// ZusatzkostenReferenzCollection fills this with "#" plus a running counter when it is
        /// empty, and its Add empties it first, so each item added there gets a new key even if it
        /// already had one.
        /// </summary>
        public string CollectionKey { get { return _collectionKey; } protected internal set { _collectionKey = value; } }
        /// <summary>
        /// Constructors, SetReferenz, Clear and the copy methods never change it; only the property
        /// setters set it to true.
        /// </summary>
        public bool Dirty { get { return _dirty; } set { _dirty = value; } }
        /// <summary>
        /// Computed on each read; it throws ArgumentNullException while ReferenzTyp is null, empty
        /// or whitespace, as on a parameterless or cleared instance.
        /// </summary>
        public string ReferenzKey { get { return (GetReferenzKey(this)); } }
        public short Mandant
        {
            get { return _mandant; }
            set
            {
                if (Equals(value, _mandant))
                    return;
                _mandant = value;
                _dirty = true;
            }
        }
        public string ReferenzTyp
        {
            get { return _referenzTyp; }
            set
            {
                // Ordinal and case-sensitive here, although the equality methods ignore case: "ek"
                // replacing "EK" marks Dirty, yet both still compare equal.
                if (string.Equals(value, _referenzTyp))
                    return;
                _referenzTyp = value;
                _dirty = true;
            }
        }
        public int ReferenzBelPosId
        {
            get { return _referenzBelPosId; }
            set
            {
                if (Equals(value, _referenzBelPosId))
                    return;
                _referenzBelPosId = value;
                _dirty = true;
            }
        }
        public int ReferenzBelId
        {
            get { return _referenzBelId; }
            set
            {
                if (Equals(value, _referenzBelId))
                    return;
                _referenzBelId = value;
                _dirty = true;
            }
        }
        public short ReferenzWirkung
        {
            get { return _referenzWirkung; }
            set
            {
                if (Equals(value, _referenzWirkung))
                    return;
                _referenzWirkung = value;
                _dirty = true;
            }
        }
        public string ReferenzBelegnummer
        {
            get { return _referenzBelegnummer; }
            set
            {
                if (string.Equals(value, _referenzBelegnummer))
                    return;
                _referenzBelegnummer = value;
                _dirty = true;
            }
        }
        public string ReferenzText
        {
            get { return _referenzText; }
            set
            {
                if (string.Equals(value, _referenzText))
                    return;
                _referenzText = value;
                _dirty = true;
            }
        }
        #endregion //Properties

        #region Methoden
        /// <summary>
        /// Setzt den Beleg der Zusatzkosten.
        /// </summary>
        /// <param name="erfItem"></param>
        public void SetReferenz(ZusatzkostenReferenz erfItem)
        {
            // Copies Mandant, type, both ids and Wirkung, but not Belegnummer, Text, CollectionKey
            // or Dirty; erfItem must not be null.
            _mandant = erfItem.Mandant;
            _referenzTyp = erfItem.ReferenzTyp;
            _referenzBelId = erfItem.ReferenzBelId;
            _referenzBelPosId = erfItem.ReferenzBelPosId;
            _referenzWirkung = erfItem.ReferenzWirkung;
        } // public void SetReferenz(ZusatzkostenReferenz erfItem)

        public void Clear()
        {
            // Resets strings to string.Empty rather than null and leaves CollectionKey and Dirty
            // alone; afterwards IsNullOrEmpty returns true and ReferenzKey throws.
            _mandant = 0;
            _referenzTyp = string.Empty;
            _referenzBelPosId = 0;
            _referenzBelId = 0;
            _referenzBelegnummer = string.Empty;
            _referenzText = string.Empty;
            _referenzWirkung = 0;
        } // public void Clear()
        public void CopyValues(ZusatzkostenReferenz source)
        {
            // A null source clears this instance instead of throwing.
            if (source == null)
                Clear();
            else
            {
                // Copies all seven data fields, while CollectionKey and Dirty keep their own
                // values.
                _mandant = source.Mandant;
                _referenzTyp = source.ReferenzTyp;
                _referenzBelPosId = source.ReferenzBelPosId;
                _referenzBelId = source.ReferenzBelId;
                _referenzBelegnummer = source.ReferenzBelegnummer;
                _referenzText = source.ReferenzText;
                _referenzWirkung = source.ReferenzWirkung;
            }
        } // public void CopyValues(ZusatzkostenReferenz source)
        public void CopyFrom(BelegeZusatzkostenDataItem dataItem)
        {
            if (dataItem == null)
                Clear();
            else
            {
                _mandant = dataItem.Mandant;
                _referenzTyp = dataItem.ReferenzTyp;
                // GetValueOrDefault turns a missing id into 0, the value IsNullOrEmpty treats as
                // unset.
                _referenzBelPosId = dataItem.ReferenzBelPosID.GetValueOrDefault();
                _referenzBelId = dataItem.ReferenzBelID.GetValueOrDefault();
                _referenzBelegnummer = dataItem.ReferenzBelegnummer;
                _referenzText = dataItem.ReferenzText;
                _referenzWirkung = dataItem.ReferenzWirkung;
            }
        } // public void CopyFrom(BelegeZusatzkostenDataItem dataItem)
        public void CopyTo(ZusatzkostenReferenz dest)
        {
            // Delegates to the destination's CopyValues; dest must not be null.
            dest.CopyValues(this);
        } // public void CopyTo(ZusatzkostenReferenz dest)
        public ZusatzkostenReferenz Clone()
        {
            ZusatzkostenReferenz c;

            // The new instance starts with an empty CollectionKey and Dirty false; only the data
            // fields are copied.
            c = new ZusatzkostenReferenz();
            c.CopyValues(this);
            return (c);
        } // public ZusatzkostenReferenz Clone()

        public static bool EqualsBelegReferenz(ZusatzkostenReferenz objA, ZusatzkostenReferenz objB)
        {
            // The reference check covers both the same-object and both-null cases; exactly one
            // null gives false.
            if ((object)objA == (object)objB) return (true);
            if (objA == null && objB == null) return (true);
            if (objA == null || objB == null) return (false);
            return (objA.EqualsBelegReferenz(objB));
        } // public static bool EqualsBelegReferenz(ZusatzkostenReferenz objA, ZusatzkostenReferenz objB)
        public bool EqualsBelegReferenz(ZusatzkostenReferenz source)
        {
            // Matches on ReferenzTyp, compared case-insensitively with the invariant culture, and
            // on ReferenzBelId only; BelPosId, Mandant and the text fields are ignored, so EK:10:1
            // and ek:10:2 count as the same Beleg.
            if (source == null) return (false);
            if ((object)this == (object)source) return (true);

            // referenztyp muss immer in beiden objekten gesetzt sein
            // referenzbelid muss immer in beiden objekten gesetzt sein

            if (!string.Equals(_referenzTyp, source.ReferenzTyp, StringComparison.InvariantCultureIgnoreCase)) return (false);
            if (!Equals(_referenzBelId, source.ReferenzBelId)) return (false);
            return (true);
        } // public bool EqualsBelegReferenz(ZusatzkostenReferenz source)
        public static bool EqualsReferenz(ZusatzkostenReferenz objA, ZusatzkostenReferenz objB)
        {
            if ((object)objA == (object)objB) return (true);
            if (objA == null && objB == null) return (true);
            if (objA == null || objB == null) return (false);
            return (objA.EqualsReferenz(objB));
        } // public static bool EqualsReferenz(ZusatzkostenReferenz objA, ZusatzkostenReferenz objB)
        public bool EqualsReferenz(ZusatzkostenReferenz source)
        {
            // Requires equal type (case-insensitive), BelPosId, BelId and Mandant; BelPosId is
            // compared exactly, so EK:10:0 and EK:10:7 do not match.
            if (source == null) return (false);
            if ((object)this == (object)source) return (true);

            // mandant muss immer in beiden objekten gesetzt sein
            // referenztyp muss immer in beiden objekten gesetzt sein
            // referenzbelid muss immer in beiden objekten gesetzt sein
            // referenzbelposid kann in einem objekt gesetzt sein und im
            //                   anderen nicht

            if (!string.Equals(_referenzTyp, source.ReferenzTyp, StringComparison.InvariantCultureIgnoreCase)) return (false);
            // Int arguments cannot convert to ZusatzkostenReferenz, so Equals here resolves to
            // object.Equals(object, object) and compares the boxed values.
            if (!Equals(_referenzBelPosId, source.ReferenzBelPosId)) return (false);
            if (!Equals(_referenzBelId, source.ReferenzBelId)) return (false);
            if (!Equals(_mandant, source.Mandant)) return (false);
            return (true);
        } // public bool EqualsReferenz(ZusatzkostenReferenz source)
        public static bool Equals(ZusatzkostenReferenz objA, ZusatzkostenReferenz objB)
        {
            if ((object)objA == (object)objB) return (true);
            if (objA == null && objB == null) return (true);
            if (objA == null || objB == null) return (false);
            // Resolves to the typed instance overload below, not to object.Equals.
            return (objA.Equals(objB));
        } // public static bool Equals(ZusatzkostenReferenz objA, ZusatzkostenReferenz objB)
        public bool Equals(ZusatzkostenReferenz source)
        {
            // Adds Belegnummer and Text, both compared case-insensitively, to the EqualsReferenz
            // checks; Wirkung is not compared, and null and "" count as different for both text
            // fields.
            if (source == null) return (false);
            if ((object)this == (object)source) return (true);
            if (!string.Equals(_referenzTyp, source.ReferenzTyp, StringComparison.InvariantCultureIgnoreCase)) return (false);
            if (!Equals(_referenzBelPosId, source.ReferenzBelPosId)) return (false);
            if (!Equals(_referenzBelId, source.ReferenzBelId)) return (false);
            if (!string.Equals(_referenzBelegnummer, source.ReferenzBelegnummer, StringComparison.InvariantCultureIgnoreCase)) return (false);
            if (!string.Equals(_referenzText, source.ReferenzText, StringComparison.InvariantCultureIgnoreCase)) return (false);
            if (!Equals(_mandant, source.Mandant)) return (false);
            return (true);
        } // public bool Equals(ZusatzkostenReferenz source)
        #endregion //Methoden
    }
}
