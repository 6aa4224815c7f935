/*
 * Wraps a total completion report for one production order and collects every problem in one error
 * list instead of throwing. The constructor loads the order and records errors if loading fails or
 * the order is already ended. Prepare, then Execute, each run only while the list is still empty.
 * Prepare creates the GesamtFm that Execute needs, so Prepare must be called first.
 */
using System;
using System.Runtime.CompilerServices;
using belnetor.Sage100.Integration.Pps;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Pps.Helpers
{
	public class GesamtfertigmeldungHelper
	{
		private readonly Mandant _mandant;

		private readonly bool _mitUnterbaugruppen;

		private ApplicationStateInfo _errors;

		public ApplicationStateInfo Errors
		{
			get
			{
				// The error list is created lazily on first access, so Errors never returns null.
				if ((object)_errors == null)
				{
					_errors = new ApplicationStateInfo();
				}
				return _errors;
			}
		}

		public Beleg Fertigungsauftrag { get; internal set; }

		public GesamtFm Gesamtfertigmeldung { get; internal set; }

		public GesamtfertigmeldungHelper(Mandant man, int belId, bool mitUnterbaugruppen)
		{
			_mandant = man;
			_mitUnterbaugruppen = mitUnterbaugruppen;
			Fertigungsauftrag = new Beleg(_mandant);
			if (!Fertigungsauftrag.Load(belId, _mitUnterbaugruppen))
			{
				Errors.AppendError(25020, Fertigungsauftrag.Errors.GetDescriptionSummary());
			}
			// This check runs even after a failed load, so both errors can be recorded.
			if (Fertigungsauftrag.IstBeendet)
			{
				Errors.AppendError(25020, $"Fertigungsauftrag {belId} bereits beendet");
			}
		}

		public void Prepare()
		{
			if (Errors.Count <= 0)
			{
				Gesamtfertigmeldung = new GesamtFm(_mandant);
				Gesamtfertigmeldung.MitUnterbaugruppenFertigmelden = _mitUnterbaugruppen;
				// The report ends the production order once it runs.
				Gesamtfertigmeldung.MitFertigungsauftragBeenden = true;
				try
				{
					// The reported quantity is the actual quantity minus the user field
					// USER_IstMengeGesamtFM when that field exists, e.g. 10 minus 4 gives 6.
					decimal num = Fertigungsauftrag.IstMenge;
					if (Fertigungsauftrag.UserDefinedFields.Contains("USER_IstMengeGesamtFM"))
					{
						num -= ConversionHelper.ToDecimal(Fertigungsauftrag.UserDefinedFields["USER_IstMengeGesamtFM"].Value);
					}
					Gesamtfertigmeldung.Prepare(Fertigungsauftrag, num);
					if (Gesamtfertigmeldung.Errors.Count > 0)
					{
						Errors.AppendError(25020, Gesamtfertigmeldung.Errors.GetDescriptionSummary());
					}
				}
				catch (Exception ex)
				{
					Errors.AppendException(ex);
				}
			}
		}

		public void Execute()
		{
			if (Errors.Count > 0)
			{
				return;
			}
			try
			{
				Gesamtfertigmeldung.Execute();
				if (Gesamtfertigmeldung.Errors.Count > 0)
				{
					Errors.AppendError(25020, Gesamtfertigmeldung.Errors.GetDescriptionSummary());
				}
			}
			catch (Exception ex)
			{
				Errors.AppendException(ex);
			}
		}
	}
}
