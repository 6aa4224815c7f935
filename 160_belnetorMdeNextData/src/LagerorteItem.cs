/*
 * Maps a row of ELBELORLagerorte, keyed by Mandant and Lagerkennung, and pairs each short flag
 * column with a bool view. The flag columns hold -1 for true and 0 for false. Each ...Bool
 * property reads and writes its column and is marked SqlIgnoreProperty, so only the short value is
 * mapped. Clone gives a shallow copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// Maps to ELBELORLagerorte; the class name "Lager" here must equal UserDefinedFieldsClassName.
    /// </summary>
    [SqlTableInstruction(tableName: "ELBELORLagerorte", "Lager")]
    public class LagerorteItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Lager";

        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Lagerkennung { get; set; } = "";
        
        public string? Bezeichnung { get; set; }
        
        public short IstSperrlager { get; set; }
        /// <summary>
        /// The getter tests for exactly -1, so a stored 1 reads as false, and the setter writes
        /// only -1 or 0. Example: IstSperrlager = 1 gives IstSperrlagerBool false, and setting it
        /// true stores -1.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstSperrlagerBool { get => (IstSperrlager == -1); set {if (value == true) IstSperrlager = -1; else IstSperrlager = 0;}}
        
        public string? Lagertechnik { get; set; }

        public short IstDispoLager { get; set; }
        [SqlIgnoreProperty]
        public bool IstDispoLagerBool { get => (IstDispoLager == -1); set {if (value == true) IstDispoLager = -1; else IstDispoLager = 0;}}

        public short IstFremdlager { get; set; }
        [SqlIgnoreProperty]
        public bool IstFremdlagerBool { get => (IstFremdlager == -1); set {if (value == true) IstFremdlager = -1; else IstFremdlager = 0;}}

        public short IstKommissionslager { get; set; }
        [SqlIgnoreProperty]
        public bool IstKommissionslagerBool { get => (IstKommissionslager == -1); set {if (value == true) IstKommissionslager = -1; else IstKommissionslager = 0;}}

        public short Aktiv { get; set; }
        [SqlIgnoreProperty]
        public bool AktivBool { get => (Aktiv == -1); set {if (value == true) Aktiv = -1; else Aktiv = 0;}}

        public LagerorteItem Clone()
        {
            return (LagerorteItem)MemberwiseClone();
        }
    }
}
