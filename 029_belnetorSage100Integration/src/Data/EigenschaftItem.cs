using System;

namespace belnetor.Sage100.Integration.Data
{
    /// <summary>
    /// A property value (abaEigenschaften) of a company (Mandant 0: every company) for an area
    /// (Bereich "*": every area).
    /// </summary>
    public class EigenschaftItem
    {
        public Int16 Mandant { get; set; }
        public Int16 Typ { get; set; }
        public Int32 Eigenschaft { get; set; }
        public string Bereich { get; set; }
        public Int16 Datentyp { get; set; }
        public bool Cache { get; set; }
        public string Wert { get; set; }
        public string Bezeichnung { get; set; }
    }

    /// <summary>
    /// The definition of a property (abaEigenschaftenEigenschaften).
    /// </summary>
    public class EigenschaftEigenschaftItem
    {
        public Int32 Eigenschaft { get; set; }
        public string Bezeichnung { get; set; }
    }
}
