/*
 * Holds one analysis-characteristic setting on top of AnalysenMerkmaleBaseItem, keyed by article
 * number, Auspraegung ID, account and their groups, with interval, counter and mode values. It
 * returns null for both user-field names and offers only a shallow Clone, with no equality members
 * of its own.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    public class ArtikelAnalysenMerkmaleKtoItem : AnalysenMerkmaleBaseItem
    {
        public static bool SupportsUserFields;
        #region Overrides of AnalysenMerkmaleBaseItem

        /// <inheritdoc />
        public override string UserDefinedFieldsClassName => null;
        /// <inheritdoc />
        public override string UserFieldClassTable => null;
        #endregion

        [SqlIgnoreProperty]
        public int ID { get; set; }

        public string Kto { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public string KtoGruppe { get; set; }

        public string Artikelgruppe { get; set; }

        public short? AnalyseIntervall { get; set; }

        public short? AnalyseIntervallCounter { get; set; }

        public ChargenAnalysenEnum.AnalyseIntervallModus? AnalyseIntervallModus { get; set; }

        public ChargenAnalysenEnum.PflichtwertModus? PflichtwertModus { get; set; }

        public bool IstDruckMerkmal { get; set; }


        /// <summary>
        /// MemberwiseClone copies the fields one by one, so the clone shares any reference held by
        /// inherited members with the original. The Pps items instead clone UserDefinedFields
        /// separately.
        /// </summary>
        public ArtikelAnalysenMerkmaleKtoItem Clone()
        {
            var clone = (ArtikelAnalysenMerkmaleKtoItem)MemberwiseClone();
            return clone;
        }
    }
}
