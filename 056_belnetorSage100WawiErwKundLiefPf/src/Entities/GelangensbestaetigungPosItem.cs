/*
 * Holds one position of a Gelangensbestaetigung as a flat set of properties with no logic. It
 * carries an invoice and a delivery-note document, each with id, year, number and formatted
 * number, type and date, and the invoice adds currency, amount and reference. It also carries the
 * account and the article with its quantity in two units. GelangenId and Mandant are plain values
 * that the code here neither sets nor checks.
 */
using System;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities
{
	public class GelangensbestaetigungPosItem
	{
		public int Id { get; set; }

		/// <summary>
		/// An int with no link to a header object in this code; whoever builds the position must
		/// set it.
		/// </summary>
		public int GelangenId { get; set; }

		public Int16 Mandant { get; set; }

		#region Beleg
		public int RechnungBelId { get; set; }
		public string RechnungBelegart { get; set; }
		public int RechnungBelegjahr { get; set; }
		public int RechnungBelegnummer { get; set; }
		public string RechnungBelegnummerFormatiert { get; set; }
		public string RechnungWkz { get; set; }
		public decimal RechnungBetrag { get; set; }
		public string RechnungReferenznummer { get; set; }
		public DateTime RechnungBelegdatum { get; set; }

		public int LieferscheinBelId { get; set; }
		public int LieferscheinBelegjahr { get; set; }
		public int LieferscheinBelegnummer { get; set; }
		public string LieferscheinBelegnummerFormatiert { get; set; }
		public string LieferscheinBelegart { get; set; }
		public DateTime LieferscheinBelegdatum { get; set; }
		#endregion
		
		#region Adressen
		public string Kto { get; set; }
		public string KtoMatchcode { get; set; }
		#endregion

		#region Artikel
		public string Artikelnummer { get; set; }
		public string Bezeichnung { get; set; }
		/// <summary>
		/// Menge is given in Mengeneinheit, and MengeBasis holds the quantity in BasisME. Nothing
		/// here converts one into the other or keeps them in step.
		/// </summary>
		public decimal Menge { get; set; }
		public string Mengeneinheit { get; set; }
		public decimal MengeBasis { get; set; }
		public string BasisME { get; set; }

		/// <summary>
		/// Chargen and Seriennummern are single strings, so any list of several values must be
		/// joined and split by the code that writes and reads them.
		/// </summary>
		public string Chargen { get; set; }
		public string Seriennummern { get; set; }
		#endregion
		
		public GelangensbestaetigungPosItem()
		{ }		
	}
}
