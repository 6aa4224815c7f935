/*
 * Maps a row of ELBELORMandantenPerioden, keyed by Jahr, Periode and Mandant, with optional Beginn
 * and Ende dates and a Gesperrt flag. Unlike several sibling items, it does not derive from
 * UserDefinedFieldEntityBase.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "ELBELORMandantenPerioden")]
    public class MandantenPeriodenItem
    {
        [Key]
        public short Jahr { get; set; }
        [Key]
        public short Periode { get; set; }
        [Key]
        public short Mandant { get; set; }

        public int PeriodeGesamt { get; set; }

        public string? BezeichnungPeriode { get; set; }

        public string? BezeichnungJahr { get; set; }

        public string? BezeichnungKurz { get; set; }
        
        public DateTime? Beginn { get; set; }
        
        public DateTime? Ende { get; set; }
        
        public short Gesperrt { get; set; }
        /// <summary>
        /// Gesperrt == -1 reads as true, and the setter stores only -1 or 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool GesperrtBool { get => (Gesperrt == -1); set {if (value == true) Gesperrt = -1; else Gesperrt = 0;}}

        public MandantenPeriodenItem Clone()
        {
            return (MandantenPeriodenItem)MemberwiseClone();
        }

    }
}
