/*
 * Holds one Charge with its InToleranz flag, plus the account, article and Merkmal identifiers it
 * belongs to.
 */
namespace belnetor.Sage100.Integration.Reservierung.Data
{
	internal class ChargeInToleranz
	{
		public string	Charge { get; set; }
		/// <summary>
		/// Defaults to false until a caller sets it.
		/// </summary>
		public bool		InToleranz { get; set; }

		public string	KtoGruppe { get; set; }
		public string	Kto { get; set; }

		public string	Artikelgruppe { get; set; }
		public string	Artikelnummer { get; set; }
		public int		MerkmalID { get; set; }
		public int		LfdNrMerkmalId { get; set; }
	}
}
