/*
 * Maps a row of abaMengeneinheiten keyed by ME, with a nullable flag and a nullable
 * Umrechungsfaktor.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMengeneinheiten")]
    public class MengeneinheitenItem
    {
        [Key]
        public string ME { get; set; } = "";
        public short? IstGewichtseinheit { get; set; }
        /// <summary>
        /// Null reads as null, -1 as true and anything else as false. Setting null stores null,
        /// true stores -1 and false stores 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? IstGewichtseinheitBool { get => (IstGewichtseinheit == null ? null : (IstGewichtseinheit ?? -1) == -1); set { if (value == null) IstGewichtseinheit = null; else if ((bool)value == true) IstGewichtseinheit = -1; else IstGewichtseinheit = 0;
            } }

        public decimal? Umrechungsfaktor { get; set; }

        public MengeneinheitenItem Clone()
        {
            return (MengeneinheitenItem)MemberwiseClone();
        }
    }
}
