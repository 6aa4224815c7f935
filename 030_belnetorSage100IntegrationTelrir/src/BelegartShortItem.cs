/*
 * Holds a document type's code, capture kind as a short and description, with an empty
 * user-defined-fields class name.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Integration.Telrirel
{
	public class BelegartShortItem : UserDefinedFieldEntityBase
	{
		public override string UserDefinedFieldsClassName => "";

		public string Kennzeichen { get; set; }

		public short Erfassungsart { get; set; }

		public string Bezeichnung { get; set; }
	}
}
