/*
 * Carries a row of ELBELORKontokorrent keyed by Kto and Mandant, with Matchcode, Adresse, Gruppe,
 * Vertreter, Rechnungsempfaenger, Preisliste, Rabattliste and the IstGesperrt flag. KtoArt is
 * stored but is not part of the key.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("ELBELORKontokorrent", "Kontokorrent")]
    public class KontokorrentItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Kontokorrent";
        [Key]
        public string Kto { get; set; }
        public string KtoArt { get; set; }
        [Key]
        public short Mandant { get; set; }
        public string Matchcode { get; set; }
        public int? Adresse { get; set; }
        public string Gruppe { get; set; }
        public string Vertreter { get; set; }
        public string Rechnungsempfaenger { get; set; }
        public short IstGesperrt { get; set; }
        [SqlIgnoreProperty]
        public bool IstGesperrtBool
        {
            // IstGesperrtBool has no field of its own: it reads -1 as true and anything else as
            // false, and it writes -1 or 0 into IstGesperrt.
            get => IstGesperrt == -1;
            set
            {
                if (value == true)
                    IstGesperrt = -1;
                else IstGesperrt = 0;
            }
        }

        /// <summary>
        /// Non-nullable int, so a new instance holds 0 here and in Rabattliste.
        /// </summary>
        public int Preisliste { get; set; }

        public int Rabattliste { get; set; }

        public KontokorrentItem Clone() => (KontokorrentItem)base.MemberwiseClone();
    }
}
