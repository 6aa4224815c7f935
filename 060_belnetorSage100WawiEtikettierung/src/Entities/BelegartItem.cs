/*
 * Describes a document type by Kennzeichen and Bezeichnung, with three short USER_ fields for
 * labelling, RFID labelling and post labels.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
	public class BelegartItem
	{
		public BelegartItem()
		{
		}

		public string Kennzeichen { get; set; }
		public string Bezeichnung { get; set; }
		public short USER_MitEtikettierung { get; set; }
		public short USER_MitEtikettierungRFID { get; set; }
		public short USER_MitPostEtikett { get; set; }
	}
}
