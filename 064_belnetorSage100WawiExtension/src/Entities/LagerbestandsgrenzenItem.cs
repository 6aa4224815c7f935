/*
 * One stock-limit candidate row returned by GetTemplate and inserted by ExecuteInsert. Standort,
 * Kommissionierzone and Lagerkennung may be null, and PlatzID is 0 when no place bounds were
 * given.
 */
using System;

namespace belnetor.Sage100.Wawi.Extension.Entities
{
    using belnetor.Shared.Data;

    public class LagerbestandsgrenzenItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName { get { return null; } }

        public Int16 Mandant { get; set; }

        public String Artikelnummer { get; set; }

        public Int32 AuspraegungID { get; set; }

        public String Standort { get; set; }

        public String Kommissionierzone { get; set; }

        public String Lagerkennung { get; set; }

        public Int32 PlatzID { get; set; }

        public LagerbestandsgrenzenItem()
        { }
    }
}
