using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel
{
	/// <summary>
	/// Extension methods on Beleg for cached account lookup, delivery dates, payment terms and
	/// process references.
	/// </summary>
	public static class BelegExt
	{
		#region A0Konto
        /// <summary>
        /// Es wird das Kontokorrent anhand der A0-Konto-ID aus der DB gelesen und zurückgeliefert (1. Lesezugriff) oder
        /// es wird das Kontokorrent direkt aus dem Cache geholt (ab 2. Lesezugriff).
        /// Grund: Es ist bekannt, dass CAbf.IsBelegFreigegeben() mehrmals hintereinander aufgerufen wird und somit
        ///        soll das Koko nur 1x grundgelesen werden.
        /// </summary>
        /// <param name="beleg">Aktueller Beleg</param>
        // Hinweis: diese Methode muss im Shared hier erstellt werden, wegen .GARRITIXProperties für Cache
        public static KontokorrentItem KontokorrentItem(this Beleg beleg, Renlarex.OfficeLine.Engine.Mandant man)
		{
			// Only the first call reads from the database; later calls on the same Beleg return
			// the cached item even if A0Konto changed since.
			if (!beleg.GarritixProperties.ExistParameter("belnetorKontokorrentItem"))
				beleg.GarritixProperties.ObjectValues["belnetorKontokorrentItem"] = man.MainDevice.Entities.Kontokorrent.GetItem(beleg.A0Konto, man.Id);
			return (KontokorrentItem)beleg.GarritixProperties.ObjectValues["belnetorKontokorrentItem"];
		}
		#endregion
		#region Liefertermin + Lieferwoche

		/// <summary>
		/// Frühester neuer Liefertermin (+Lieferwoche = KW) über alle relevanten Positionen ermittelt. Falls ohne Positionen, dann KopfBereich > Liefertermin
		/// </summary>
		public static DateTime LieferterminFirst(this Beleg beleg)
		{
			// Only article and reserved lines with a positive base quantity count, so comments and
			// returned lines do not affect the date.
			var lp = beleg.Positionen.Where(p => (p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Reserviert) && p.MengeBasis > 0).ToList();
			return lp.Count == 0 ? beleg.Liefertermin : lp.Min(p => p.Liefertermin);
		}

        /// <summary>
        /// Spätester neuer Liefertermin (+Lieferwoche = KW) über alle relevanten Positionen ermittelt. Falls ohne Positionen, dann KopfBereich > Liefertermin
        /// </summary>
        public static DateTime LieferterminLast(this Beleg beleg)
		{
			// Same filter as LieferterminFirst, so both bounds come from the same set of lines.
			var lp = beleg.Positionen.Where(p => (p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Reserviert) && p.MengeBasis > 0).ToList();
			return lp.Count == 0 ? beleg.Liefertermin : lp.Max(p => p.Liefertermin);
		}

		/// <summary>
		/// Liefertermin muss im Kopf schon vorhanden sein. Kopf-Liefertermin wird dann in die Positionen kopiert und Lieferwoche anhand Liefertermin realisiert
		/// </summary>
		public static void RefreshLiefertermin(this Beleg beleg)
		{
			// Without a valid head date nothing is changed, neither head nor lines.
			if (!beleg.Liefertermin.IsValidDate()) return;

			beleg.SetLiefertermin(beleg.Liefertermin.Date, true);
		}

		public static void SetLiefertermin(this Beleg beleg, DateTime liefertermin, bool withPos)
		{
			beleg.Liefertermin = liefertermin.Date;
		    // The week follows DIN 1355, so a date always lands in the ISO-style calendar week,
		    // e.g. 1 January may belong to week 52 or 53.
		    beleg.Lieferwoche = CalendarWeekDIN1355.FromDate(liefertermin.Date).ToInt32;

            // Comment lines also get the date, unlike the lines used for the first and last date.
            if (withPos)
		        beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Reserviert || p.Positionstyp == Positionstyp.Kommentar).ToList().ForEach(p => p.SetLiefertermin(liefertermin.Date));
        }
		#endregion
		#region ZKDs

		/// <summary>
		/// RefreshZKDsFaelligkeit
		/// </summary>
		public static void InitValutaDate(this Beleg beleg)
		{
			// A missing instalment list is left alone here, while RecalcZahlungskonditionen
			// creates an empty one.
			if (beleg.ZKDs == null) return;

			// Falls die Faelligkeit kleiner dem Beleggdatum ist, dann nimm das Beleggdatum
			foreach (var zkd in beleg.ZKDs)
				if (beleg.Belegdatum > zkd.Faelligkeit)
					zkd.Faelligkeit = beleg.Belegdatum;
		}

        /// <summary>
        /// Die Buchhaltung erwartet die 2. Belegzeile mit den Vorgängen für den Beleg
        /// </summary>
        public static void SetVorgang(this Beleg beleg, Renlarex.OfficeLine.Engine.Mandant man, int vorgangId)
        {
            // Zero means no process, so the Beleg keeps its current references.
            if (vorgangId == 0) return;

            beleg.SetVorgangsHandle(vorgangId);
            // The main process handle is only filled when still unset, an existing one is kept.
            if (beleg.Hauptvorgang != null && beleg.Hauptvorgang.Handle == 0) beleg.Hauptvorgang.Handle = vorgangId;

            beleg.HauptvorgangsMatchcode = beleg.Erfassungsart == Erfassungsart.Einkauf ? VorgangHelper.GetEKVorgangsMatchcode(man, vorgangId) : VorgangHelper.GetVKVorgangsMatchcode(man, vorgangId);
        }

        public static void RecalcZahlungskonditionen(this Beleg beleg)
        {
            if (beleg.ZKDs == null) beleg.ZKDs = new BelegZkdCollection();
            if (beleg.ZKDs.Count == 0) return;

            // Betrag, welcher von ZKDs berechnet wurde
            var zkd = beleg.ZKDs.Sum(z => z.Betrag);
            // Betrag = Betrag, auf welchem die ZKDs gerechnet wurden - Betrag, den die ZKDs ergaben = Restbetrag
            var diff = beleg.Bruttobetrag - zkd;
            // Nothing to balance when the instalments already add up to the gross amount.
            if (beleg.Bruttobetrag == zkd) return;

            // Über Array laufen und solange Wert von Restbetrag von ZKDs abziehen, bis der Restbetrag weg ist
            for (int i = beleg.ZKDs.Count - 1; i >= 0; i--)
            {
                // Walks from the last instalment backwards, so the rounding difference lands on
                // the latest due dates first.
                var z = beleg.ZKDs[i];
                // Example: gross 100, instalments 60 and 39.99 give diff 0.01, and the last
                // becomes 40.00.
                if (z.Betrag + diff > 0)
                {
                    z.Betrag += diff;
                    return;
                }
                // An instalment that cannot absorb the difference is zeroed and its amount carried
                // on to the previous one.
                diff = diff > 0 ? diff - z.Betrag : diff + z.Betrag;
                z.Betrag = 0;
            }
        }
		#endregion
	}
}
