/*
 * Collects production order documents (Beleg) to be ended and, on request, a prepared GesamtFm for
 * each one, then runs them in a fixed order. PrepareFaBeenden must be called for every order
 * before FasBeenden. FasBeenden first executes all prepared GesamtFm reports and only then ends
 * each queued order. GesamtFmBatchId is read during preparation, so it must be set before
 * PrepareFaBeenden to take effect. CreateAktuellFaBeleg separately builds a new order for an
 * article and accepts only Fertigungsart "EF".
 */
using belnetor.Sage100.Integration.Pps;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Logging;
using System.Collections.Generic;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using static Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung;
using static Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.RENROZO
{
	public class OnlinePpsManager
	{
		#region private members

		private Mandant _man;
		private FaBelegManager _faMgr = new FaBelegManager();
		private List<Beleg> _faBelege2Beenden = new List<Beleg>();
		private List<GesamtFm> _gesamtFmsBeforeBeenden = new List<GesamtFm>();

		#endregion

		#region properties

		public int GesamtFmBatchId { get; set; } = 0;

		#endregion

		public OnlinePpsManager(Mandant man)
		{
			_man = man;
		}

		/// <summary>
		/// Loads the order and queues it for FasBeenden. Any exception is logged and rethrown, and
		/// if preparing the GesamtFm fails, the order stays queued without one.
		/// </summary>
		public void PrepareFaBeenden(int faId, bool prepareGesamtFm, bool mitUnterbaugruppen)
		{
			try
			{
				var faBeleg = _faMgr.GetFaBeleg(_man, faId, mitUnterbaugruppen);
				_faBelege2Beenden.Add(faBeleg);

				if (!prepareGesamtFm) return;

				PrepareGesamtFm(faBeleg, mitUnterbaugruppen);
			}
			catch (System.Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		private void PrepareGesamtFm(Beleg faBeleg, bool mitUnterbaugruppen)
		{
			// Material is booked as a receipt from this order, no withdrawal is booked, and time
			// is booked with each report.
			var gesamtFm = new GesamtFm(_man);
			gesamtFm.Config.MaterialZugangArt = MaterialZugangArten.VondiesemFAbeleg;
			gesamtFm.Config.MaterialEntnahmeArt = MaterialEntnahmeArten.KeineEntnahmeBuchen;
			gesamtFm.Config.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.BeiJederRueckmeldung;
			gesamtFm.Config.MitUnterbaugruppenFertigmelden = mitUnterbaugruppen;
			gesamtFm.Config.MitFertigungsauftragBeenden = true;
			gesamtFm.Prepare(faBeleg, faBeleg.IstMenge,
				faBeleg.ArtikelItem(_man),
				faBeleg.ArtikelVariant(_man)
				);

			// Zero means no batch; otherwise every Rueckmeldung of the prepared report gets the
			// batch id.
			if (GesamtFmBatchId != 0)
			{
				foreach (var rm in gesamtFm.Rueckmeldungen)
					rm.SetBatchId(_man, GesamtFmBatchId);
			}

			_gesamtFmsBeforeBeenden.Add(gesamtFm);
		}

		public void FasBeenden()
		{
			foreach (var gfm in _gesamtFmsBeforeBeenden)
			{
				// Ending is switched off for execution, and the orders are ended by the loop below
				// instead.
				gfm.Config.MitFertigungsauftragBeenden = false;
				gfm.Execute();
			}

			foreach (var faBeleg in _faBelege2Beenden)
			{
				// Stops at the first order that cannot be ended. Orders ended earlier stay ended,
				// and later ones are not attempted.
				if(!faBeleg.BelegBeenden(faBeleg.BelegHandle, _man))
				{
					throw new OfficeLineException(faBeleg.Errors.GetDescriptionSummary());
				}
			}
		}

		public Beleg CreateAktuellFaBeleg(string artikel, int auspraegungId, BelegVerursacher verursacher, bool mitUnterbaugruppen, string standort)
		{
			Beleg faBeleg = FertigungsAuftragProvider.Create(_man, artikel, auspraegungId, "", mitUnterbaugruppen);

			if (faBeleg.Fertigungsart != "EF") throw new OfficeLineException($"Fertigungsart {faBeleg.Fertigungsart} ist nicht geeignet für die Online-Produktion.");

			// The location is written only when it is non-blank and the document has a
			// USER_Standort field.
			if (!string.IsNullOrWhiteSpace(standort) && faBeleg.UserDefinedFields.Contains("USER_Standort")) faBeleg.set_UserDefinedField("USER_Standort", standort);
			EntityExt.Attach(faBeleg, _man);
			// Without a verursacher the target quantity is 1, and the production quantity follows
			// it.
			faBeleg.Sollmenge = verursacher == null ? 1m : verursacher.Menge;
			faBeleg.Fertigungsmenge = faBeleg.Sollmenge;
			faBeleg.Recalc(mitUnterbaugruppen);
			faBeleg.Terminieren();
			if (verursacher != null) faBeleg.VerursacherCollection.Add(verursacher);
			return faBeleg;
		}
	}
}
