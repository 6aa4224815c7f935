using belnetor.Sage100.Integration.Pps;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
using ArtikelVariantItem = belnetor.Shared.Data.ArtikelVariantItem;
using Beleg = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;
using BelegPosition = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
	public static class PpsData
	{
		/// <summary>
		/// Gibt den Verursacher eines Fertigungsauftragsbeleges zurueck
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="belPosId">BelPosId</param>
		/// <returns>Liste der Verursacher</returns>
		public static PpsFaBelegeBedarfVerursacherSet GetPpsVerursacher(Mandant man, int belPosId, DispositionBedarfsverursacher verursacherTyp)
		{
			QueryParameterList qpl = new QueryParameterList();
			qpl.AddClauseParameter("Mandant", man.Id);
			qpl.AddClauseParameter("Verursachertyp", verursacherTyp);
			qpl.AddClauseParameter("VerursacherID", belPosId);
			// RueckmeldungID 0 restricts the result to causer rows that are not tied to a
			// completion confirmation.
			qpl.AddClauseParameter("RueckmeldungID", 0);

			PpsFaBelegeBedarfVerursacherSet verursacherSet = new PpsFaBelegeBedarfVerursacherSet();

			foreach (PpsFaBelegeBedarfVerursacherItem item in man.MainDevice.Entities.PpsFaBelegeBedarfVerursacher.GetList(qpl))
			{
				// Causer rows whose production order cannot be loaded for this client are skipped.
				PpsFaBelegeItem doc = man.MainDevice.Entities.PpsFaBelege.GetItem(item.BelID, man.Id);

				if (doc == null)
					continue;

				// Only production orders flagged in this user field count as covering the demand,
				// and all other causers are dropped.
				if (ConversionHelper.ToBoolean(doc.UserDefinedFields["USER_IstVerfuegbarkeitBedarfsdecker"].Value))
					verursacherSet.Add(item);
			}

			return verursacherSet;
		}

		/// <summary>
		/// Prüft ob ein Fertigungsauftrag eingelastet ist.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="faBelId"></param>
		/// <returns></returns>
		public static bool IstBelegEingelastet(Mandant man, int faBelId)
		{
			PpsFaBelegeItem doc = man.MainDevice.Entities.PpsFaBelege.GetItem(faBelId, man.Id);
			if (doc == null)
				return false;

			return doc.IstEingelastet;
		}

		/// <summary>
		/// Holt alle nicht eingelasteten zugeordneten FA-Belege.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="belposId">BelPosId</param>
		/// <param name="verursacherTyp">Verursachertyp</param>
		/// <returns>List mit allen Fa-Beleg,die nicht eingelastet sind.</returns>
		public static List<Beleg> GetNotEingelasteteFaBelege(Mandant man, int belposId, DispositionBedarfsverursacher verursacherTyp)
		{
			PpsFaBelegeBedarfVerursacherSet set = GetPpsVerursacher(man, belposId, verursacherTyp);
			// Null means there are no causers at all. An empty list, returned further down, means
			// every causing order is already scheduled, and callers have to handle both cases.
			if (set == null)
				return null;

			//Keine FA-Verursacher
			if (set.Count == 0)
				return null;

			List<Beleg> faBelege = new List<Beleg>();

			foreach (PpsFaBelegeBedarfVerursacherItem it in set)
			{
				//Prüfe ob Beleg eingelastet ist.
				if (IstBelegEingelastet(man, it.BelID))
					continue;

				Beleg faBeleg = new Beleg(man);
				faBeleg.Load(it.BelID);
				faBelege.Add(faBeleg);
			}

			return faBelege;
		}

		/// <summary>
		/// holt den FA-Beleg über seine Id
		/// </summary>
		/// <param name="man"></param>
		/// <param name="belId"></param>
		/// <returns></returns>
		public static Beleg GetFabeleg(Mandant man, int belId)
		{
			Beleg fa = new Beleg(man);
			fa.Load(belId);
			return fa;
		}

		/// <summary>
		/// Liefert Fertigungsauftrag auf Artikelnummer und Auspraegung.
		/// Die Methode liefert <b>immer</b> einen Fertigungsauftrag.
		/// Wenn es noch keine gibt, wird eine leere angeboten.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="artikelnummer">Artikelnummer</param>
		/// <param name="auspraegungId">AuspraegungsId</param>
		/// <param name="variante">Version</param>
		/// <returns>Beleg</returns>
		public static Beleg GetFabeleg(Mandant man, string artikelnummer, int auspraegungId, string variante)
		{
			// The false argument is passed through unchanged to the provider.
			return FertigungsAuftragProvider.Create(man, artikelnummer, auspraegungId, variante, false);
		}

		/// <summary>
		/// Holt die Id des FA-Beleges
		/// </summary>
		/// <param name="man"></param>
		/// <param name="belposid"></param>
		/// <returns></returns>
		public static int GetFaPositionBelId(Mandant man, int belposid)
		{
			// Both values are integers formatted into the filter, so no quoting is needed.
			return ConversionHelper.ToInt32(man.MainDevice.GenericConnection.Lookup.GetValue("BelId", "ELBELORPpsFaBelegePositionen", string.Format("Mandant = {0} AND BelPosId = {1}", man.Id, belposid)));
		}

		/// <summary>
		/// Holt die Produktions-Vorlaufzeit für Fertigungsaufträge.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="artItem">Artikel</param>
		/// <param name="auspraegungId">AuspraegungsId</param>
		/// <returns>Tage</returns>
		public static short GetProductionDays(Mandant man, ArtikelItem artItem, int auspraegungId)
		{
			ArtikelVariantItem artVar = artItem.Varianten.FirstOrDefault(x => x.AuspraegungID == auspraegungId);

			// The days are added step by step as short values, and an overflow would wrap without
			// an error. For example, a replenishment time of 5, a variant lead time of 3 and a QS
			// time of 2 give 10.
			short days = 0;

			//Wiederbeschaffungszeit einrechnen
			if (ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250204126)))
				if (artVar != null)
					days += artVar.Wiederbeschaffungszeit ?? 0;

			if (ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250204127)))
			{
				//Erst Artikelvariante holen, da hier die Vorlaufzeit spezifische für diese Variante gepflegt werden kann
				short vorlaufzeitVariante = 0;

				if (artVar != null)
					vorlaufzeitVariante = ConversionHelper.ToInt16(artVar.UserDefinedFields["USER_Produktionsvorlaufzeit"].Value);

				// A lead time maintained on the variant takes precedence over the general setting.
				// Zero or negative values count as not maintained.
				if (vorlaufzeitVariante > 0)
					//Vorlaufzeit Artikelvariante gepflegt, diese wird genommen
					days += vorlaufzeitVariante;
				else
					//Vorlaufzeit zu Variante nicht gepflegt, prüfen ob es sich um ein PPS- oder WWS-Artikel handelt
					if (!(artItem.Stuecklistentyp == 2))
					//Es handelt sich um ein WWS-Artikel, ixvoDex-Einstellung für die Vorlaufzeit auslesen
					days += ConversionHelper.ToInt16(man.PropertyManager.GetValue(250204125));
			}

			//Qualitaetssicherungszeit
			if (ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250204128)))
			{
				short qsZeit = ConversionHelper.ToInt16(artItem.UserDefinedFields["USER_Qualitaetssicherungszeit"].Value);

				if (qsZeit > 0)
					days += qsZeit;
				else if (!(artItem.Stuecklistentyp == 2))
					days += ConversionHelper.ToInt16(man.PropertyManager.GetValue(250204102));
			}

			return days;
		}

		/// <summary>
		/// Holt die Artikelvariante des BelegPosition.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="belPos">BelegPosition</param>
		/// <returns>Variante</returns>
		public static string GetPpsVariante(Mandant man, BelegPosition belPos)
		{
			string variante = ConversionHelper.ToString(belPos.UserProperties["USER_Fertigungvariante"].Value);
			// The value "0" counts as unset just like blank, and both fall through to the
			// customer-language lookup. The single & evaluates both sides, and a null variante
			// still yields false here.
			if (!string.IsNullOrWhiteSpace(variante) & variante != "0")
				return variante;

			string sprache = string.Empty;
			// A missing account leaves sprache empty, which takes the branch without language in
			// the private overload.
			KontokorrentItem kto = EntityData.GetKontokorrentItem(man, belPos.Parent.A0Konto);
			if (kto != null)
				sprache = ConversionHelper.ToString(kto.UserDefinedFields["USER_SpracheRessListe"].Value);

			return GetPpsVariante(man, belPos.Artikelnummer, belPos.AuspraegungsHandle, belPos.Parent.A0Konto, sprache);
		}

		/// <summary>
		/// Holt die Artikelvariante des BelegPosition.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="belPos">BelegPosition</param>
		/// <returns>Variante</returns>
		public static string GetPpsVariante(Mandant man, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition belPos)
		{
			return GetPpsVariante(man, belPos.RessourceNummer, belPos.AuspraegungsHandle, null, null);
		}

		/// <summary>
		/// Holt die Artikelvariante des BelegPosition.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="artikelnummer">ArtikelNr</param>
		/// <param name="auspraegungId">AuspraegungId</param>
		/// <param name="kto">Kunde</param>
		/// <param name="sprache">Sprache</param>
		/// <returns>Variante</returns>
		private static string GetPpsVariante(Mandant man, string artikelnummer, int auspraegungId, string kto, string sprache)
		{
			// Without a language, for example when called from a production order position, the
			// language table is skipped entirely.
			if (string.IsNullOrEmpty(sprache))
				return PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(man, artikelnummer, auspraegungId, kto, null);

			StringBuilder sb = new StringBuilder();
			sb.Append("SELECT TOP 1 s.Variante");
			sb.Append(" FROM abaVerfuegbarkeitRessourcenKopfSprachen s WITH (ReadUnCommitted)");
			sb.Append("  INNER JOIN ELBELORPpsRessourcenKopf r WITH (ReadUnCommitted)");
			sb.Append("   ON s.Mandant = r.Mandant");
			sb.Append("   AND s.Artikelnummer = r.Artikelnummer");
			sb.Append("   AND s.AuspraegungID = r.AuspraegungID");
			sb.Append("   AND s.Variante = r.Variante");
			sb.Append(" WHERE s.Mandant = @Mandant");
			sb.Append("  AND s.Artikelnummer = @Artikelnummer");
			sb.Append("  AND s.AuspraegungID = @AuspraegungID");
			sb.Append("  AND (ISNULL(s.Sprache, '*') = @Sprache OR ISNULL(s.Sprache, '*') = '*')");
			sb.Append("  AND r.[Status] IN ('G', 'S')");
			// Rows with no language count as the wildcard '*'. Sorting descending puts a row for
			// the exact language ahead of the wildcard row, because '*' sorts below letters in the
			// usual collations. So with @Sprache 'DE' and rows 'DE' and '*', the 'DE' variant
			// wins.
			sb.Append(" ORDER BY ISNULL(s.Sprache, '*') DESC");

			IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), true);
			cmd.AppendInParameter("Mandant", typeof(short), man.Id);
			cmd.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
			cmd.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
			cmd.AppendInParameter("Sprache", typeof(string), sprache);
			using (IGenericReader r = cmd.ExecuteReader())
			{
				// Only the first row matters, since the loop returns on it. With no row at all,
				// control falls through to the general fallback below.
				while (r.Read())
					return r.GetString("Variante");
			}

			// Reached when no resource header in status G or S has a matching language row, so the
			// lookup runs again without language.
			return PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(man, artikelnummer, auspraegungId, kto, null);
		}
	}
}
