using System;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten.Jobs
{
    /// <summary>A batch of an applicator pallet (row of abaPalEtiApplikatorPalChargen) with its user fields.</summary>
    public class PalEtiApplicatorPalChargeItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "ApplikatorPalChargen";

        public long Versandeinheit { get; set; }
        public string Charge { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public decimal? Menge { get; set; }
    }
}
