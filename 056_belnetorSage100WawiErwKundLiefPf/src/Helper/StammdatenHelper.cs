/*
 * Validates article, account and country master data against a filter that the caller supplies,
 * and reports the result through an out message instead of a return value or an exception. Each
 * method sets meldung to null first. It returns early with no message when any criterion is blank
 * or zero, which counts as no restriction. It then looks up the record through StammdatenData and
 * formats a resource text when the record is missing or lies outside the filter.
 */
using Renlarex.OfficeLine.Engine;
using System;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Properties;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper
{
	public static class StammdatenHelper
	{
		#region Validation-Functions
		public static void ValidateArtikelInformation(Mandant mandant, string artikelnummer, string artikelgruppeVon, string artikelgruppeBis, out string meldung)
		{
			meldung = null;

			if (string.IsNullOrWhiteSpace(artikelnummer) || string.IsNullOrWhiteSpace(artikelgruppeVon) || string.IsNullOrWhiteSpace(artikelgruppeBis))
			{
				return;
			}

			var artikel = StammdatenData.GetArtikel(mandant, artikelnummer);

			// Compares after ToLower with the culture-sensitive string.Compare, so the range check
			// ignores case and includes both bounds. For example, group "b10" with range "A" to
			// "C" passes, while "d" fails.
			if (artikel == null || string.Compare(artikel.Artikelgruppe.ToLower(), artikelgruppeVon.ToLower()) < 0 || string.Compare(artikel.Artikelgruppe.ToLower(), artikelgruppeBis.ToLower()) > 0)
				meldung = string.Format(Resources.Artikelnummer_X0_nicht_in_Artikelgruppe_X1, artikelnummer, artikelgruppeVon, artikelgruppeBis);
		}

		public static void ValidateKontoInformation(Mandant mandant, string kto, string ktoGruppe, out string meldung)
		{
			meldung = null;

			if (string.IsNullOrWhiteSpace(kto) || string.IsNullOrWhiteSpace(ktoGruppe))
			{
				return;
			}

			var konto = StammdatenData.GetKonto(mandant, kto);

			// The account must match the group exactly, ignoring case. A missing account yields
			// the same message as a wrong group.
			if (konto == null || konto.GruppeValue.ToLower() != ktoGruppe.ToLower())
				meldung = string.Format(Resources.Konto_X0_nicht_in_Kontogruppe_X1, kto, ktoGruppe);
		}

		public static void ValidateLandInformation(Mandant mandant, string land, int landGruppeId, out string meldung)
		{
			meldung = null;

			if (string.IsNullOrWhiteSpace(land) || landGruppeId == 0)
			{
				return;
			}

			var landgruppeLand = StammdatenData.GetLaendergruppen(mandant, land);

			// Passes when any of the country's group assignments carries the requested id, and
			// fails when the lookup returns null or an empty list.
			if (landgruppeLand == null || !landgruppeLand.Any(l => l.LandgruppeId == landGruppeId))
			{
				var landgruppe = Integration.Data.LaendergruppenData.GetItem(mandant, landGruppeId);
				// Looks up the group only to name it in the message. If it is not found, the
				// null-conditional inserts an empty value instead of throwing.
				meldung = string.Format(Resources.Land_X0_nicht_in_Landgruppe_X1, land, landgruppe?.Gruppe);
			}
		}
		#endregion
	}
}
