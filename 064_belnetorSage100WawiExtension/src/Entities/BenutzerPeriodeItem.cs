/*
 * One per-user period lock row, keyed by Mandant, Jahr, Periode and Benutzer as Save's match
 * clause shows. Its four Gesperrt flags map to columns of the same names, and GetDynamicParameters
 * from the base class turns it into statement parameters.
 */
using System;

namespace belnetor.Sage100.Wawi.Extension.Entities
{
    using belnetor.Shared.Data;

    public class BenutzerPeriodeItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName { get { return null; } }

        public Int16 Mandant { get; set; }

        public Int16 Jahr { get; set; }

        public Int16 Periode { get; set; }

        public String Benutzer { get; set; }

        public bool GesperrtVerkauf { get; set; }

        public bool GesperrtEinkauf { get; set; }

        public bool GesperrtLager { get; set; }

        public bool GesperrtProduktion { get; set; }
    }
}
