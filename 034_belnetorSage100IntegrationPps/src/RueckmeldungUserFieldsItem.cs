/*
 * Holds Mandant, RueckmeldungID and BatchID as user-defined fields of a PPS feedback record.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Integration.Pps
{
    /// <summary>
    /// Benutzerdefinierte Felder einer PPS-Rückmeldung
    /// </summary>
    public class RueckmeldungUserFieldsItem : UserDefinedFieldEntityBase
    {
        private const string UserFieldsTableName = "abaPpsRueckmeldung";

        /// <summary>
        /// The override supplies abaPpsRueckmeldung as the field set name.
        /// </summary>
        public override string UserDefinedFieldsClassName
        {
            get => RueckmeldungUserFieldsItem.UserFieldsTableName;
        }

        public Int16 Mandant { get; set; }

        public Int32 RueckmeldungID { get; set; }
        
        public Int32 BatchID { get; set; }
    }
}
