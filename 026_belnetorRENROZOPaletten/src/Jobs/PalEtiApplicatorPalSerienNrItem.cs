using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten.Jobs
{
    /// <summary>A serial number of an applicator pallet (row of abaPalEtiApplikatorPalSerienNr) with its user fields.</summary>
    public class PalEtiApplicatorPalSerienNrItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "ApplikatorPalSerienNr";

        public long Versandeinheit { get; set; }
        public string SerienNr { get; set; }
    }
}
