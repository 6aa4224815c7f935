/*
 * Adds nullable keys for the source position (Versandeinheit, Belegjahr, StID, RefStID) to the
 * fields inherited from PalPosReferenceItem.
 */
using System;
using Dapper;
using belnetor.Shared;
using belnetor.Shared.Data;
using System.Diagnostics.CodeAnalysis;

namespace belnetor.RENROZO.Paletten
{
    [Obsolete("Do not use it any more")]
    public class KomPalPosReferenceItem : PalPosReferenceItem
    {
        public long? SourceVersandeinheit { get; set; }
        public short? SourceBelegjahr { get; set; }
        public int? SourceStID { get; set; }
        public int? SourceRefStID { get; set; }
    }
}
