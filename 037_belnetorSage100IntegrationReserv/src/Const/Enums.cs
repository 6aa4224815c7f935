namespace belnetor.Sage100.Integration.Reservierung.Const
{
	public static class Enums
	{
		/// <summary>
		/// Colour slots for showing batches. 0 means no colour.
		/// </summary>
		public enum Farbnummern : short
		{
			None = 0,
			Color1 = 1,
			Color2 = 2,
			Color3 = 3,
			Color4 = 4
		}

		public enum ModusFarblicheDarstellungDatum
		{
			Verfallsdatum = 0,
			RestlaufzeitHersteller = 1,
			RestlaufzeitZentrallager = 2,
			RestlaufzeitVerkaufsstelle = 3,
			RestlaufzeitEndverbraucher = 4
		}

		public enum ReservierungErfassungModus
		{
			/// <summary>
			/// -1 means the mode is taken from the document type instead of being set here.
			/// </summary>
			ByBelegart = -1,
			Manuell = 0,
			Automatisch = 1,
			// the name the capture (043) gives the mode left open
			Undefined = ByBelegart,
			// the reservation proxy (042): only the selected positions
			NurSelektiertePositionen = 2
		}

		public enum ReservierungModus
		{
			Keine = 0,
			Immer = 1,
			Kundenbezogen = 2,
			Artikelbezogen = 3,
			ArtikelKundenbezogen = 4
		}

		public enum ReservierungWirkung
		{
			Negativ = -1,
			Keine = 0,
			Positiv = 1,
			/// <summary>
			/// 2 means no stock effect of its own, but reservations are carried over from the
			/// reference document.
			/// </summary>
			KeineAberUebernahmeAusRefBeleg = 2,
			// the names the data classes use for the stock effects
			Bestandsreduzierung = Negativ,
			Bestandserhöhung = Positiv,
			// the names of the capture (043): no effect, and the effect its sorting leaves out
			None = Keine,
			Ignoriert = 3,
			// the names of the reservation handlers (042) for the stored values -1, 1 and 2, and the binding (stock
			// reducing) effect
			NichtErfassbar = Negativ,
			Endgueltig = Positiv,
			Temporaer = KeineAberUebernahmeAusRefBeleg,
			KommitWirkung = Negativ,
			// name of the MDE pallets (078): a reservation the disposition counts
			InDisposition = Positiv,
			// name of the MDE production reservations (015): a reservation without binding stock effect
			Frei = Keine
		}

        public enum SecurityApps : int
        {
            SecurityAppUnknown = 0,
            SecurityAppReservierungen = 93
        }

        /// <summary>
        /// The stored values 0 and 1 choose between item stock and shipping-unit stock. Lookups in
        /// ZukunftigerLagerBestandData always use Versandeinheiten.
        /// </summary>
        public enum ReservierungDatenherkunftBestand
        {
            Artikel = 0,
            Versandeinheiten = 1,
            // further names of the item stock
            Lagerbestand = Artikel,
            Lagerplatzbestand = Artikel,
            Menge = Artikel
        }

        /// <summary>
        /// Kind of a stock row of the reservation info; the value becomes the type of the reservation made from it
        /// (ReservierungenInfoList.ToReservierungenList): a sales order reservation.
        /// </summary>
        public enum ReservierungPosTyp : short
        {
            Artikel = (short)Renlarex.OfficeLine.Wawi.Tools.DispositionsTyp.Kundenauftrag
        }

        /// <summary>
        /// Feedback kinds (ELBELORPpsRueckmeldungen.Typ) the reservations look at: the material report.
        /// </summary>
        public static class PSRueckmeldungsTyp
        {
            public const short Rueckmeldung = (short)Renlarex.OfficeLine.Pps.Tool.RueckmeldungArten.Material;
        }
    }
}
