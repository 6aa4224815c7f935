/*
 * Extends the short document-type record with a sales document type's settings as plain settable
 * properties, with no logic of its own.
 */
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Wawi.BelegBasic;

namespace belnetor.Sage100.Integration.Telrirel
{
	public class BelegartVerkaufItem : BelegartShortItem
	{
		/// <summary>
		/// Same class name that BelegartExt uses to look up user-defined fields for every type not
		/// marked Einkauf.
		/// </summary>
		public override string UserDefinedFieldsClassName => "VKBelegart";

		public string BezeichnungReport { get; set; }

		public string Nummernkreis { get; set; }
		/// <summary>
		/// Nullable settings like this one can stay unset, unlike the plain bool and short ones.
		/// </summary>
		public short? NummernkreisArt { get; set; }
		public short? Gleichgewichtsstatistik { get; set; }

		public bool IstInitialbeleg { get; set; }
		public bool IstDialoganlage { get; set; }
		public bool IstSammelbeleg { get; set; }
		public short? RoherloesModus { get; set; }
		public short? StatistikWirkungUmsatz { get; set; }
		public short? StatistikWirkungMenge { get; set; }
		public bool MitFibuUebergabe { get; set; }
		public short? FibuUebergabeMode { get; set; }
		public bool Disposition { get; set; }
		/// <summary>
		/// Nothing in this class ties this value to the Disposition flag above, so each must be set
		/// on its own.
		/// </summary>
		public short DispositionWirkung { get; set; }
		public bool Lagerbuchung { get; set; }
		public short LagerbuchungWirkung { get; set; }
		public bool GGBestellt { get; set; }
		public short GGBestelltWirkung { get; set; }
		public bool GGGeliefert { get; set; }
		public short GGGeliefertWirkung { get; set; }
		public bool GGRetour { get; set; }
		public short GGRetourWirkung { get; set; }
		public bool GGBerechnet { get; set; }
		public short GGBerechnetWirkung { get; set; }
		public string LBWPositiv { get; set; }
		public string LBWNegativ { get; set; }
		public bool MEKBerechnung { get; set; }
		public bool MitNachweisPflicht { get; set; }
		public bool MitGueltigkeit { get; set; }
		public bool Archiv { get; set; }
		public short? Projekt { get; set; }
		public bool Editierbar { get; set; }
		public int? Option { get; set; }
		/// <summary>
		/// Unlike Option, this is non-nullable and reads zero when never set.
		/// </summary>
		public int OptionXRM { get; set; }
		public short? AnzeigeIndex { get; set; }
	}
}
