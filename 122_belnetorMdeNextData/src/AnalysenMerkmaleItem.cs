/*
 * Plain data holder for one row of abaAnalysenMerkmale; ArtikelAnalysenMerkmaleData fills it from
 * a "select *" query, so each property is matched to a column of the same name and has no logic of
 * its own.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    public class AnalysenMerkmaleItem
    {
        public short Mandant { get; set; }
        public int MerkmalID { get; set; }
        public string Bezeichnung { get; set; }
        public int? MerkmalGruppe { get; set; }
        public short? Nks { get; set; }
        public short? Type { get; set; }
        public int? Size { get; set; }
        public short? ComboBoxMode { get; set; }
        public string ComboBoxSource { get; set; }
        public bool ComboBoxLimitToList { get; set; }
        public short Nullable { get; set; }
        public int? AnzeigeIndex { get; set; }
        public bool MitProbenPalette { get; set; }
        public bool MitProbenQuelle { get; set; }
        public bool IstBewertungRelativ { get; set; }
        public short Aktiv { get; set; }
    }
}
