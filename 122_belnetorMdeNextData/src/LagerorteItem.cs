/*
 * Represents a row of ELBELORLagerorte keyed by Lagerkennung and Mandant, with Bezeichnung and
 * Lagertechnik as strings. Five short columns, IstSperrlager, IstDispoLager, IstFremdlager,
 * IstKommissionslager and Aktiv, each have a Bool twin that reads and writes the short directly,
 * with -1 as true and 0 as false. The twins hold no state, so the short is the only stored value,
 * and changing the short changes what its twin reports at once.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("ELBELORLagerorte", "Lager")]
    public class LagerorteItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Lager";
        [Key]
        public string Lagerkennung { get; set; }
        [Key]
        public short Mandant { get; set; }
        public string Bezeichnung { get; set; }
        public short IstSperrlager { get; set; }
        [SqlIgnoreProperty]
        public bool IstSperrlagerBool
        {
            // Only -1 reads true; a stored 1 reads false, so a value written with a different
            // convention shows as not set.
            get => IstSperrlager == -1;
            set
            {
                // Setting true writes -1 and setting false writes 0, so IstSperrlager = 1 read
                // through the twin and written back becomes 0.
                if (value)
                    IstSperrlager = -1;
                else
                    IstSperrlager = 0;
            }
        }

        public string Lagertechnik { get; set; }
        public short IstDispoLager { get; set; }

        [SqlIgnoreProperty]
        public bool IstDispoLagerBool
        {
            get => IstDispoLager == -1;
            set
            {
                if (value)
                    IstDispoLager = -1;
                else
                    IstDispoLager = 0;
            }
        }

        public short IstFremdlager { get; set; }

        [SqlIgnoreProperty]
        public bool IstFremdlagerBool
        {
            get => IstFremdlager == -1;
            set
            {
                if (value)
                    IstFremdlager = -1;
                else
                    IstFremdlager = 0;
            }
        }

        public short IstKommissionslager { get; set; }

        [SqlIgnoreProperty]
        public bool IstKommissionslagerBool
        {
            get => IstKommissionslager == -1;
            set
            {
                if (value)
                    IstKommissionslager = -1;
                else
                    IstKommissionslager = 0;
            }
        }

        /// <summary>
        /// Non-nullable, so a new instance starts with Aktiv = 0 and AktivBool = false, the same as
        /// every other flag in this class.
        /// </summary>
        public short Aktiv { get; set; }

        [SqlIgnoreProperty]
        public bool AktivBool
        {
            get => Aktiv == -1;
            set
            {
                if (value)
                    Aktiv = -1;
                else
                    Aktiv = 0;
            }
        }

        public LagerorteItem Clone() => (LagerorteItem)base.MemberwiseClone();
    }
}
