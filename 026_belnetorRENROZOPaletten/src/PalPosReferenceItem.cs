/*
 * Points to one pallet position by Versandeinheit, Belegjahr and StID and carries its base
 * quantity, batches and serial numbers; SetMenge and ToMengePosition convert to and from
 * MengePositionItem.
 */
using belnetor.Shared;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Reference to one pallet position (Versandeinheit, Belegjahr, StID) with a quantity, its batches and serial numbers.
    /// </summary>
    public class PalPosReferenceItem : belnetor.Shared.Data.UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "abaPalettePos";

        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        public decimal MengeBasis { get; set; }
        public PalettePosChargeItemCollection Chargen { get; set; } = new PalettePosChargeItemCollection();
        public PalettePosSeriennummerItemCollection Seriennummern { get; set; } = new PalettePosSeriennummerItemCollection();

        /// <summary>
        /// Format is Versandeinheit:Belegjahr:StID, so 17, 3 and 5 give "17:3:5";
        /// PaletteCollectionKey leaves out the StID and keys the pallet.
        /// </summary>
        public string CollectionKey => $"{Versandeinheit}:{Belegjahr}:{StID}";
        public string PaletteCollectionKey => PaletteItem.GetCollectionKey(Versandeinheit, Belegjahr);

        public void SetMenge(MengePositionItem menge)
        {
            MengeBasis = menge.MengeBasis;
            // Each call builds new collections, so the item does not keep the collections it held
            // before the call.
            Chargen = new PalettePosChargeItemCollection();
            Chargen.Merge(menge.Chargen);
            Seriennummern = new PalettePosSeriennummerItemCollection();
            Seriennummern.Merge(menge.Seriennummern);
        }

        /// <summary>
        /// Copy with its own quantity, batches, serial numbers and user-defined fields.
        /// </summary>
        public PalPosReferenceItem Clone()
        {
            var clone = (PalPosReferenceItem)MemberwiseClone();
            // MemberwiseClone leaves the clone sharing Chargen, Seriennummern and
            // UserDefinedFields with this item; SetMenge then gives the clone new collections
            // built from this item's values, and the user fields are cloned after that.
            clone.SetMenge(ToMengePosition());
            clone.UserDefinedFields = UserDefinedFields.Clone();
            return clone;
        }

        public virtual MengePositionItem ToMengePosition()
        {
            return new MengePositionItem()
            {
                MengeBasis = MengeBasis,
                Chargen = Chargen.ToChargePositionItemCollection(),
                Seriennummern = Seriennummern.ToSeriennummerPositionItemCollection()
            };
        }
    }
}
