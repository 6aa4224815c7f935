/*
 * Plain data holder for one Periode within a Jahr for a Mandant, with labels, optional Beginn and
 * Ende dates and a Gesperrt flag. It has no logic or validation.
 */
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    public class MandantenPeriodenItem
    {
        public short Jahr { get; set; }
        public short Periode { get; set; }
        public short Mandant { get; set; }
        public int PeriodeGesamt { get; set; }
        public string BezeichnungPeriode { get; set; }
        public string BezeichnungJahr { get; set; }
        public string BezeichnungKurz { get; set; }
        public DateTime? Beginn { get; set; }
        public DateTime? Ende { get; set; }
        public bool Gesperrt { get; set; }
    }
}
