/*
 * Stores the report and printer chosen for a user name within a client, together with a short
 * Bearbeitungsart code.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class USysabaUserItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => null;
        /// <summary>
        /// The empty constructor leaves every property at its type default.
        /// </summary>
        public USysabaUserItem()
        {

        }

        public int Mandant { get; set; }
        public string UserName { get; set; }
        public string BerichtName { get; set; }
        public string DruckerName { get; set; }

        public short Bearbeitungsart { get; set; }
    }
}
