/*
 * Extension methods on Beleg and BelegPosition that keep delivery dates, quantities, hint texts
 * and availability bookkeeping in step with the header, the customer and the stored order data.
 * Date handling runs from the header down to the positions: RefreshFixtermin and RefreshOCDate
 * push header values into the positions, and RefreshLiefertermin on the header then gathers the
 * positions' dates back according to a mandant setting. Per-position state is kept in
 * GARRITIXProperties under fixed keys. InitializeVerfuegbarkeitValues writes the loaded delivery
 * date and the open ordered quantity there once, and later readers rely on it having run first.
 * Split, MengenCalc and CreateBelPosTemplate build or convert positions, copying the source data
 * and recalculating quantities and prices between base, trade and packaging units.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Feiertage.BusinessLogic;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Properties;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Vorlauftage;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using belnetor.Shared;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Devices.Main;
using Renlarex.OfficeLine.Engine.LanguageService;
using Renlarex.OfficeLine.Wawi.Tools.GARRITIX;
using Renlarex.Shared.Core.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using Renlarex.Shared.Core.DataAccess.GARRITIX;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions
{
	public static class BelegExt
	{
		/// <summary>
		/// Returns the position's USER_Standort and falls back to the header's USER_Standort when
		/// the position value is missing or blank; the result is an empty string when neither has a
		/// value.
		/// </summary>
		public static string Standort(this BelegPosition pos)
		{
			string standort = pos.UserProperties.Contains("USER_Standort") ? ConversionHelper.ToString(pos.UserProperties["USER_Standort"].Value) : "";
			if (string.IsNullOrWhiteSpace(standort))
				standort = pos.Parent.UserProperties.Contains("USER_Standort") ? ConversionHelper.ToString(pos.Parent.UserProperties["USER_Standort"].Value) : "";
			return standort;
		}

        public static DateTime GetBelegFixtermin(this Beleg beleg)
        {
            return beleg.UserProperties["USER_Fixtermin"].Value.ToDateTime();
        }

        public static void SetBelegFixtermin(this Beleg beleg, DateTime fixtermin)
        {
            beleg.UserProperties["USER_Fixtermin"].Value = fixtermin;
        }

        /// <summary>
        /// The comparison uses only the date part, so a new value that differs only in time leaves
        /// both Fixtermin and Liefertermin untouched. Otherwise the Liefertermin is set back from
        /// the Fixtermin by the Vorlauftage in working days (for example, 3 Vorlauftage gives
        /// AddWorkingDays(-3)), then passed through the FeiertagManager, which may shift it again.
        /// Missing Vorlauftage count as 0.
        /// </summary>
        public static void RefreshFixtermin(this Beleg beleg, Mandant man, DateTime fixtermin)
		{
			var curFixtermin = beleg.GetBelegFixtermin();
			if (curFixtermin.Date == fixtermin.Date)
				return;

            beleg.SetBelegFixtermin(fixtermin);

            var vorlauftage = beleg.Vorlauftage(man) ?? 0;

			var feiertage = new FeiertagManager(man);
			var liefertermin = feiertage.GetValidDatum(fixtermin.AddWorkingDays(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, (short) -vorlauftage), vorlauftage, -1, true, -1);
			beleg.SetLiefertermin(liefertermin);
        }

		

		/// <summary>
		/// Applies the header USER_OCDate to every article position. Other position types keep
		/// their own value.
		/// </summary>
		public static void RefreshOCDate(this Beleg beleg)
		{
			var ocDate = beleg.UserProperties["USER_OCDate"].Value.ToDateTime();
			foreach (var pos in beleg.Positionen.Where(a => a.Positionstyp == Positionstyp.Artikel))
                pos.RefreshOCDate(ocDate);
        }

        /// <summary>
        /// The Liefertermin is only ever moved later, never earlier. If the header date is not
        /// after the position's date, the position keeps its own OC date, for example header 10th,
        /// position 12th, Liefertermin 11th gives Liefertermin 12th. If the header date is later,
        /// it is copied into the position first and then applied the same way. In each branch an
        /// invalid date stops the method before anything is written.
        /// </summary>
        public static void RefreshOCDate(this BelegPosition belPos, DateTime ocDate)
        {
            var posOCDate = belPos.UserProperties["USER_OCDate"].Value.ToDateTime();
            if (ocDate.Date <= posOCDate.Date)
            {
                if (!posOCDate.IsValidDate())
                    return;
                if (posOCDate.Date > belPos.Liefertermin.Date)
                    belPos.SetLiefertermin(posOCDate.Date);
            }
            else
            {
                if (!ocDate.IsValidDate())
                    return;
                belPos.set_UserProperty("USER_OCDate", ocDate.Date);
                if (ocDate.Date > belPos.Liefertermin.Date)
                    belPos.SetLiefertermin(ocDate.Date);
            }
        }

        /// <summary>
        /// Runs in two independent stages. The first stage is the pending "change to last position"
        /// request: all article positions get the latest position date and its calendar week. The
        /// flag is cleared even when that date is invalid, so the request is used up either way.
        /// </summary>
        public static void RefreshLiefertermin(this Beleg beleg, Mandant man)
		{
			if (beleg.GetBelegChangeLieferterminToLastPos())
			{
				var liefertermin = beleg.LieferterminLast();

				if (liefertermin.IsValidDate())
				{
					//652543 - Lieferwoche muss auch angepasst werden
					foreach (var p in beleg.PositionenArtikel())
					{
						p.Liefertermin = beleg.LieferterminLast();
						p.Lieferwoche = liefertermin.Kalenderwoche();
					}
				}


				beleg.SetBelegChangeLieferterminToLastPos(false);
			}

			// The mode comes from the mandant setting with the numeric key and decides whether the
			// header takes the earliest or latest position date. Any other value leaves
			// newLiefertermin at DateTime.MinValue for the validity check below.
			var auto = (Enums.AktualisierungLieferterminInBeleg)man.PropertyManager.GetValue(250204106).ToInt16();
			if (auto == Enums.AktualisierungLieferterminInBeleg.KeineAktualisierung)
				return;
			if (beleg.Positionen.Count <= 0)
				return;

			var newLiefertermin = DateTime.MinValue;
			switch (auto)
			{
				case Enums.AktualisierungLieferterminInBeleg.KeineAktualisierung:
					break;
				case Enums.AktualisierungLieferterminInBeleg.FruehsterLieferterminAusBelegPosition:
					newLiefertermin = beleg.LieferterminFirst();
					break;
				case Enums.AktualisierungLieferterminInBeleg.SpaetesterLieferterminAusBelegPosition:
					newLiefertermin = beleg.LieferterminLast();
					break;
			}

			if (!newLiefertermin.IsValidDate())
				return;

			// The week is computed from the value just assigned, so header date and week always
			// match after an update.
			beleg.Liefertermin = newLiefertermin;
			beleg.Lieferwoche = beleg.Liefertermin.Kalenderwoche();
		}

		/// <summary>
		/// Clears the "Fixtermin changed" marker first, so it reflects only this run.
		/// </summary>
		public static void RefreshLiefertermin(this BelegPosition pos, Mandant man)
		{
			pos.SetBelegPositionFixterminGeaendert(false);

			var fixtermin = pos.Parent.GetBelegFixtermin();
			var liefertermin = pos.Liefertermin;

            // Syncs the position's OC date with the header before reading it back, so posOCDate
            // already includes any later header date.
            pos.RefreshOCDate(pos.Parent.UserProperties["USER_OCDate"].Value.ToDateTime());
			var posOCDate = pos.UserProperties["USER_OCDate"].Value.ToDateTime();

			if (fixtermin.IsValidDate())
			{
				var vorlauftage = pos.Parent.Vorlauftage(man) ?? 0;
				// When the Belegart option is on and the Fixtermin is not after a valid OC date,
				// the header Fixtermin is moved to after the OC date. The position is marked, and
				// its Liefertermin becomes the OC date itself. This writes to the parent Beleg, so
				// it also changes the Fixtermin the other positions see.
				if (pos.Parent.Belegart.UserProperties(man)["USER_PruefeAuslieferungAb"].Value.ToBoolean()
					&& posOCDate.IsValidDate() && fixtermin <= posOCDate)
				{
                    var oc = new FeiertagManager(man).GetValidDatum(posOCDate.AddWorkingDays(man, vorlauftage), vorlauftage, 1, true, pos.Parent.A1AdressNummer);
                    pos.Parent.SetBelegFixtermin(oc);

					pos.SetBelegPositionFixterminGeaendert(true);
					liefertermin = posOCDate;
				}
				else
					liefertermin = new FeiertagManager(man).GetValidDatum(fixtermin.AddWorkingDays(man, vorlauftage * -1), vorlauftage, -1, true, -1);
			}
            else if(liefertermin < posOCDate)
                liefertermin = posOCDate;

			if (!liefertermin.IsValidDate())
				return;

			pos.SetLiefertermin(liefertermin);
		}

		/// <summary>
		/// Returns two new positions built from pos and leaves pos itself unchanged. The first
		/// holds the rest and the second holds the requested quantity, for example MengeBasis 10
		/// split at 3 gives 7 and 3. A requested quantity equal to or above the current MengeBasis
		/// throws.
		/// </summary>
		public static List<BelegPosition> Split(this BelegPosition pos, Mandant mandant, decimal mengeBasis)
		{
			if (mengeBasis >= pos.MengeBasis)
				throw new ArgumentOutOfRangeException("mengeBasis");
			List<BelegPosition> splitted = new List<BelegPosition>();

            var lagerPos1 = new LagerPosition();
            var lagerPos2 = new LagerPosition();
            
            // Both halves start from copies of the first storage place, so each keeps the same
            // place but with its own quantity. Without a storage place, plain new LagerPosition
            // objects carry only the quantity.
            if (pos.Lagerplatz != null && pos.Lagerplatz.Count > 0)
            {
                lagerPos1 = pos.Lagerplatz[0].Clone();
                lagerPos2 = pos.Lagerplatz[0].Clone();
            }

			// pos1
			lagerPos1.ResetMenge();
			lagerPos1.MengeBasis = pos.MengeBasis - mengeBasis;
			// pos2
			lagerPos2.ResetMenge();
			lagerPos2.MengeBasis = mengeBasis;

			// pos 1
			splitted.Add(CreateBelPosTemplate(mandant, pos, lagerPos1));

			// pos 2
			splitted.Add(CreateBelPosTemplate(mandant, pos, lagerPos2));

			return splitted;
		}

		/// <summary>
		/// The customer's USER_AnlieferungTage takes precedence. Only when it is zero or negative
		/// are the Vorlauftage looked up by postcode and Versand. The result is null when that
		/// lookup finds no record, which callers turn into 0.
		/// </summary>
		public static short? Vorlauftage(this Beleg beleg, Mandant man)
		{
			var vorlauftagKD = beleg.KontokorrentItem(man).UserDefinedFields["USER_AnlieferungTage"].Value.ToInt16();

			if (vorlauftagKD <= 0)
				return VorlauftagData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, beleg.A1Postleitzahl, beleg.Versand)?.Vorlauftage;
			return vorlauftagKD;
		}

		public static IEnumerable<BelegPosition> PositionenArtikel(this Beleg beleg)
		{
			return beleg.Positionen.Where(x => x.Positionstyp == Positionstyp.Artikel);
		}

		/// <summary>
		/// Returns null while the Beleg is still loading, so callers must handle a missing manager.
		/// The batch manager is chosen only when belPosChargenpflicht tests true for 2 and the
		/// factory supplied that key. Otherwise manualCall picks between the two default managers.
		/// </summary>
		public static IAbfVerfuegbarkeitManager GetVerfuegbarkeitManager(this Beleg beleg, Mandant mandant, short belPosChargenpflicht = 0, bool manualCall = false, Enums.BelegCheckMode checkMode = Enums.BelegCheckMode.Save)
		{
			if (beleg.Speichermode == BelegSpeicherstatus.Loading)
				return null;

			var manager = AbfVerfuegbarkeitFactory.CreateVerfuegbarkeit(mandant, beleg, checkMode);

			if (BitOperations.IsTrue(belPosChargenpflicht, 2) && manager.ContainsKey("VerfuegarbeitkeitManagerChargen"))
				return manager["VerfuegarbeitkeitManagerChargen"];
		
			return manualCall ? manager["VerfuegarbeitkeitManagerDefaultManualCall"] : manager["VerfuegarbeitkeitManagerDefault"];
		}

		/// <summary>
		/// Any hint added before is removed first, so repeated calls replace the hint instead of
		/// piling it up. A quantity of zero or less leaves only that removal.
		/// </summary>
		public static void AddPosHinweisText(this BelegPosition pos, Mandant man, decimal menge)
		{
            pos.ResetPosHinweisText();
            if (menge <= 0)
                return;

            StringBuilder sb = new StringBuilder();
            int hinweisStart = 0;

			if (!string.IsNullOrWhiteSpace(pos.Langtext))
			{
				sb.Append(pos.Langtext);
				// hinweisStart marks where the generated hint begins: after an existing Langtext,
				// so the two line breaks belong to the hint. With an empty Langtext it is 0 and
				// the whole text is the hint.
				hinweisStart = sb.Length;
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
			}

			// A special info text replaces the standard "not available" text. The standard text is
			// formatted with the quantity and unit and followed by the reorder text, both
			// translated into the Beleg language.
			var infotext = BelegHelper.GetSpecialInfotext(man, pos);
			if (!string.IsNullOrWhiteSpace(infotext))
				sb.AppendFormat("{0}{1}", Environment.NewLine, man.TranslationService.GetTranslation(pos.Parent.Sprache, infotext));
			else
			{
				sb.AppendFormat(man.TranslationService.GetTranslation(pos.Parent.Sprache, Properties.Resources.InfoTextNichtVerfuegbar), menge, pos.Mengeneinheit);
				sb.Append(Environment.NewLine);
				sb.Append(man.TranslationService.GetTranslation(pos.Parent.Sprache, Properties.Resources.InfoTextNichtVerfuegbarNeuBestellen));
			}
			pos.Langtext = sb.ToString();

			// Only the generated part is stored, so ResetPosHinweisText can later cut exactly this
			// text out of the Langtext again.
			pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitBelPosHinweistext"] = sb.ToString(hinweisStart, sb.Length - hinweisStart);
		}

		public static void ResetPosHinweisText(this BelegPosition pos)
		{
			if (!pos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitBelPosHinweistext"))
				return;

			// Removes every occurrence of the stored hint from the Langtext. The stored key itself
			// stays in place.
			pos.Langtext = pos.Langtext.Replace(pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitBelPosHinweistext"], "");
		}

		/// <summary>
		/// The order matters: Menge is derived from the new MengeBasis before the position is
		/// calculated, and only then is the header recalculated.
		/// </summary>
		public static void SetMengeBasisAndCalculate(this BelegPosition pos, decimal mengeBasis)
		{
			pos.MengeBasis = mengeBasis;
			pos.RefreshMenge();
			pos.Calculate();
			pos.Parent.Calculate(false);
		}

        /// <summary>
        /// MengeBasis less the quantity recorded for reduction, for example 10 with 4 recorded
        /// gives 6. Without a recorded value the full MengeBasis is returned.
        /// </summary>
        public static decimal BedarfsdeckerMengeBasis(this BelegPosition pos)
		{
			if(!pos.GARRITIXProperties.ExistParameter("belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"))
				return pos.MengeBasis;
			return pos.MengeBasis - pos.GARRITIXProperties.DecimalValues["belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"];
		}

		public static DateTime BedarfsdeckerLiefertermin(this BelegPosition pos)
		{
			if(!pos.GARRITIXProperties.ExistParameter("belnetorVerfuegbarkeitBedarfsdeckerLiefertermin"))
				return pos.Liefertermin;
			return pos.GARRITIXProperties.StringValues["belnetorVerfuegbarkeitBedarfsdeckerLiefertermin"].ToDateTime();
		}

        /// <summary>
        /// New positions (Handle 0) and positions with no stored value both report the current
        /// MengeBasis, so they never count as changed in quantity.
        /// </summary>
        public static decimal MengeBasisLoaded(this BelegPosition pos)
        {
            if (pos.Handle == 0)
                return pos.MengeBasis;
            if (!pos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitMengeBasisLoaded"))
                return pos.MengeBasis;
            return pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitMengeBasisLoaded"].ToDecimal();
        }

        /// <summary>
        /// Initializes the stored values first. After that a saved position must have the open
        /// quantity, so a missing key throws instead of returning 0.
        /// </summary>
        public static decimal MengeBestelltOffen(this BelegPosition pos, Mandant man)
        {
            pos.InitializeVerfuegbarkeitValues(man);
            if (pos.Handle == 0)
                return 0;
            if (!pos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitMengeBestelltOffen"))
                throw new ArgumentNullException("abaVerfuegbarkeitMengeBestelltOffen");
            return pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitMengeBestelltOffen"].ToDecimal();
        }

        /// <summary>
        /// Net ordered quantity of the linked Vorgang position: ordered less cancelled orders, less
        /// net delivered quantity. For example 10 − 2 − (5 − 1) gives 4. Negative results become 0.
        /// </summary>
        public static decimal MengeReservedByVerfuegbarkeit(this BelegPosition pos, Mandant man)
        {
            if (pos.Handle == 0)
                return 0;

            var vorgangsDetails = pos.GetVorgangDetails(man);
            var bestellt = (vorgangsDetails.Bestellt - vorgangsDetails.BestelltStorno - (vorgangsDetails.Geliefert - vorgangsDetails.GeliefertStorno));
            if (bestellt < 0)
                bestellt = 0;

            return bestellt;
        }

        /// <summary>
        /// Like MengeReservedByVerfuegbarkeit, but starts from the position's current MengeBasis
        /// instead of the ordered quantity. For example 8 − 2 − (5 − 1) gives 2. New positions
        /// reserve their full MengeBasis.
        /// </summary>
        public static decimal Menge2ReserveByVerfuegbarkeit(this BelegPosition pos, Mandant man)
        {
            if (pos.Handle == 0)
                return pos.MengeBasis;
            
            var vorgangsDetails = pos.GetVorgangDetails(man);
            var menge2Reserve= pos.MengeBasis - vorgangsDetails.BestelltStorno - (vorgangsDetails.Geliefert - vorgangsDetails.GeliefertStorno);
            if (menge2Reserve < 0)
                menge2Reserve = 0;
            
            return menge2Reserve;
        }

		/// <summary>
		/// A mengenart of -1, or the position's current unit, only recomputes USER_MengeVP. Any
		/// other unit switches the position to that unit and recalculates the quantity, and, with
		/// recalcPreis, converts Einzelpreis and VKMittlererEKPreis too.
		/// </summary>
		public static void MengenCalc(this BelegPosition pos, ArtikelMengenart mengenart, bool recalcPreis)
		{
			if (pos.Positionstyp != Positionstyp.Artikel && pos.Positionstyp != Positionstyp.ArtikelOhneBestand)
				return;

			decimal ekPreisBasis = 0;
			decimal ekPreisHE = 0;
			decimal ekPreisVP = 0;
			short rundung = pos.VKMengeVerpackungNks;
			decimal ekPreis = 0;

			if ((int)mengenart == -1 || pos.Mengenart == mengenart)
			{
				switch (pos.Mengenart)
				{
					case ArtikelMengenart.Basismengeneinheit:
						// USER_MengeVP holds the quantity in packaging units. From the base unit
						// both factors apply, from the trade unit only the packaging factor, and
						// in the packaging unit it is Menge itself.
						pos.UserProperties["USER_MengeVP"].Value = ArtikelMengen.Transform(pos.Menge, pos.UmrechnungsfaktorHandelME * pos.VKUmrechnungsfaktorVerpackungsME, false, rundung, 0);
						break;
					case ArtikelMengenart.Handelsmengeneinheit:
						pos.UserProperties["USER_MengeVP"].Value = ArtikelMengen.Transform(pos.Menge, pos.VKUmrechnungsfaktorVerpackungsME, false, rundung, 0);
						break;
					case ArtikelMengenart.Verpackungsmengeneinheit:
						pos.UserProperties["USER_MengeVP"].Value = pos.Menge;
						break;
				}
			}
			else
			{
				switch (mengenart)
				{
					case ArtikelMengenart.Basismengeneinheit:
						pos.Mengeneinheit = pos.BasisMengeneinheit;
						break;
					case ArtikelMengenart.Handelsmengeneinheit:
						pos.Mengeneinheit = pos.HandelMengeneinheit;
						break;
					case ArtikelMengenart.Verpackungsmengeneinheit:
						pos.Mengeneinheit = pos.VKVerpackungsMengeneinheit;
						break;
				}

				// The old unit is kept because prices are converted from the unit they were
				// entered in.
				var oldMengenart = pos.Mengenart;

				pos.Mengenart = mengenart;
				pos.RefreshMenge();

				switch (pos.Mengenart)
				{
					case ArtikelMengenart.Basismengeneinheit:
						pos.UserProperties["USER_MengeVP"].Value = ArtikelMengen.Transform(pos.Menge, pos.UmrechnungsfaktorHandelME * pos.VKUmrechnungsfaktorVerpackungsME, false, rundung, 0);
						break;
					case ArtikelMengenart.Handelsmengeneinheit:
						pos.UserProperties["USER_MengeVP"].Value = ArtikelMengen.Transform(pos.Menge, pos.VKUmrechnungsfaktorVerpackungsME, false, rundung, 0);
						break;
					case ArtikelMengenart.Verpackungsmengeneinheit:
						pos.UserProperties["USER_MengeVP"].Value = pos.Menge;
						break;
				}

				if (!recalcPreis)
					return;

				// Each price is first turned into all three units along the chain base to trade to
				// packaging, and the new unit's value is then picked. The boolean flips between
				// the two directions of the chain. Einzelpreis rounds to its own decimal places.
				rundung = pos.EinzelpreisNks;
				switch (oldMengenart)
				{
					case ArtikelMengenart.Basismengeneinheit:
						ekPreisBasis = pos.Einzelpreis;
						ekPreisHE = ArtikelMengen.Transform(ekPreisBasis, pos.UmrechnungsfaktorHandelME, true, rundung, 0);
						ekPreisVP = ArtikelMengen.Transform(ekPreisHE, pos.VKUmrechnungsfaktorVerpackungsME, true, rundung, 0);
						break;
					case ArtikelMengenart.Handelsmengeneinheit:
						ekPreisHE = pos.Einzelpreis;
						ekPreisBasis = ArtikelMengen.Transform(ekPreisHE, pos.UmrechnungsfaktorHandelME, false, rundung, 0);
						ekPreisVP = ArtikelMengen.Transform(ekPreisHE, pos.VKUmrechnungsfaktorVerpackungsME, true, rundung, 0);
						break;
					case ArtikelMengenart.Verpackungsmengeneinheit:
						ekPreisVP = pos.Einzelpreis;
						ekPreisHE = ArtikelMengen.Transform(ekPreisVP, pos.VKUmrechnungsfaktorVerpackungsME, false, rundung, 0);
						ekPreisBasis = ArtikelMengen.Transform(ekPreisHE, pos.UmrechnungsfaktorHandelME, false, rundung, 0);
						break;
				}

				switch (pos.Mengenart)
				{
					case ArtikelMengenart.Basismengeneinheit:
						pos.Einzelpreis = ekPreisBasis;
						break;
					case ArtikelMengenart.Handelsmengeneinheit:
						pos.Einzelpreis = ekPreisHE;
						break;
					case ArtikelMengenart.Verpackungsmengeneinheit:
						pos.Einzelpreis = ekPreisVP;
						break;
				}

				// VKMittlererEKPreis is converted the same way with a fixed 4 decimal places
				// instead of the Einzelpreis setting.
				rundung = 4;
				switch (oldMengenart)
				{
					case ArtikelMengenart.Basismengeneinheit:
						ekPreisBasis = pos.VKMittlererEKPreis;
						ekPreisHE = ArtikelMengen.Transform(ekPreisBasis, pos.UmrechnungsfaktorHandelME, true, rundung, 0);
						ekPreisVP = ArtikelMengen.Transform(ekPreisHE, pos.VKUmrechnungsfaktorVerpackungsME, true, rundung, 0);
						break;
					case ArtikelMengenart.Handelsmengeneinheit:
						ekPreisHE = pos.VKMittlererEKPreis;
						ekPreisBasis = ArtikelMengen.Transform(ekPreisHE, pos.UmrechnungsfaktorHandelME, false, rundung, 0);
						ekPreisVP = ArtikelMengen.Transform(ekPreisHE, pos.VKUmrechnungsfaktorVerpackungsME, true, rundung, 0);
						break;
					case ArtikelMengenart.Verpackungsmengeneinheit:
						ekPreisVP = pos.VKMittlererEKPreis;
						ekPreisHE = ArtikelMengen.Transform(ekPreisVP, pos.VKUmrechnungsfaktorVerpackungsME, false, rundung, 0);
						ekPreisBasis = ArtikelMengen.Transform(ekPreisHE, pos.UmrechnungsfaktorHandelME, false, rundung, 0);
						break;
				}

				switch (pos.Mengenart)
				{
					case ArtikelMengenart.Basismengeneinheit:
						ekPreis = ekPreisBasis;
						break;
					case ArtikelMengenart.Handelsmengeneinheit:
						ekPreis = ekPreisHE;
						break;
					case ArtikelMengenart.Verpackungsmengeneinheit:
						ekPreis = ekPreisVP;
						break;
				}

				pos.VKMittlererEKPreis = ekPreis;
			}
		}

		/// <summary>
		/// Creates the collection on first access and returns the same stored instance afterwards,
		/// so changes by callers stay on the position.
		/// </summary>
		public static MengePositionItemCollection ReservedVerfuegbareChargen(this BelegPosition pos)
		{
			if (!pos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitReservedVerfuegbareChargen"))
				pos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitReservedVerfuegbareChargen"] = new MengePositionItemCollection();
			return (MengePositionItemCollection)pos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitReservedVerfuegbareChargen"];
		}

		/// <summary>
		/// The checks run in order: first the cases that never need a check, such as non-article
		/// positions, positions without stock keeping that are not Stueckliste, an empty
		/// Stueckliste, zero quantity, and positions with a Bedarfsdecker. Then come the reasons
		/// for a check: saving when the Belegart demands it, a new position, a changed delivery
		/// date or quantity, or the first save after loading.
		/// </summary>
		public static bool IsDirtyVerfuegbarkeit(this BelegPosition pos, Mandant man, Enums.BelegCheckMode belegCheckMode)
		{
			//wenn hast lagerführung nicht aktiv ist aber stueckliste x prüfe Artikel ohne Bestand tested auch bei stueckliste X
			if (pos.Positionstyp != Positionstyp.Artikel)
				return false;
			if (!pos.HatLagerfuehrung && pos.Stuecklistentyp != Stuecklistentyp.Stueckliste)
				return false;

			if (pos.Stuecklistentyp == Stuecklistentyp.Stueckliste && !pos.Stueckliste.Any())
				return false;

			if (pos.MengeBasis <= 0)
				return false;

			if (BedarfsdeckerManager.HatBedarfsDeckerRequest(pos))
				return false;
			if (BedarfsDeckerRefData.HatBedarfsdecker(man, pos))
				return false;

			var checkMode = (Enums.PruefungVerfuegbarkeit)pos.Parent.Belegart.UserProperties(man)["USER_PruefeVerfuegbarkeitBelegBeforeSave"].Value.ToInt16();

			if (belegCheckMode == Enums.BelegCheckMode.Save && checkMode != 0)
				return true;
			if (pos.Handle == 0)
				return true;
			// LieferterminLoaded initializes the stored values as a side effect. The loaded date
			// is therefore the Liefertermin at the first such call.
			if (pos.LieferterminLoaded(man) != pos.Liefertermin)
				return true;
			if (pos.MengeBasisLoaded() != pos.MengeBasis)
				return true;

            
            if (pos.Parent.Speichermode != BelegSpeicherstatus.Loading && pos.Parent.Speicherstatus == BelegSpeicherstatus.Loading)
				return true;

			return false;
		}

		public static IEnumerable<BelegPosition> GetDirtyVerfuegbarkeitPositionen(this Beleg beleg, Mandant man, Enums.BelegCheckMode belegCheckMode)
		{
            return beleg.Positionen.Where(x => x.IsDirtyVerfuegbarkeit(man, belegCheckMode));
        }

		/// <summary>
		/// The date is stored as the string form of DateTime.ToBinary, so converting it back keeps
		/// its full value. New positions just return their current Liefertermin.
		/// </summary>
		public static DateTime LieferterminLoaded(this BelegPosition pos, Mandant man)
		{
			pos.InitializeVerfuegbarkeitValues(man);

			if (pos.Handle == 0)
				return pos.Liefertermin;
			if (!pos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitLieferterminLoaded"))
				throw new ArgumentNullException("abaVerfuegbarkeitLieferterminLoaded");
			return DateTime.FromBinary(Convert.ToInt64(pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitLieferterminLoaded"]));
		}

		/// <summary>
		/// Runs its body once per position, guarded by the stored flag. It records the open
		/// quantity of the linked Vorgang position, ordered less delivered with negatives as 0 (for
		/// example 10 − 4 gives 6), and the current Liefertermin. It must run before the position's
		/// date is changed, or the changed date is recorded as the loaded one.
		/// </summary>
		public static void InitializeVerfuegbarkeitValues(this BelegPosition pos, Mandant man)
		{
			if (!pos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitInitialized"))
				pos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitInitialized"] = false.ToDBBoolean();

			if (pos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitInitialized"].ToBoolean())
				return;

			decimal menge2Reserve = 0;
			var vorgangsPos = EntityData.GetVorPositionItem(man, pos.VorgangspositionsHandle);
			if (vorgangsPos != null)
			{
				menge2Reserve = vorgangsPos.GGBestelltValue - vorgangsPos.GGGeliefertValue;
				if (menge2Reserve <= 0)
					menge2Reserve = 0;
			}

			pos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitInitialized"] = true.ToDBBoolean();
            pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitMengeBestelltOffen"] = menge2Reserve.ToString();
            pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitLieferterminLoaded"] = pos.Liefertermin.ToBinary().ToString();
		}
        
		/// <summary>
		/// The item already held on the position is preferred to a database read. A position
		/// without a Bedarfsdecker reference counts as having an effect. A saved position takes the
		/// stored flag. A new position with a reference returns false.
		/// </summary>
		public static bool MitDispoWirkung(this BelegPosition pos, Mandant man)
		{
			//get from DB only once
			var bDec = pos.GetBedarfsDeckerRefItem(true) ?? BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, pos, true);
			if (bDec == null)
				return true;
			if (pos.Handle > 0)
                return bDec.MitDispoWirkung;
			return false; //neue Zeilen hatten noch nicht mitDispo gesetzt
		}

		/// <summary>
		/// Two separate slots exist, one for the loaded reference and one for the current one,
		/// selected by load. A missing key and a stored null both give null.
		/// </summary>
		internal static BedarfsDeckerRefItem GetBedarfsDeckerRefItem(this BelegPosition pos, bool load = false)
		{
			string param = "abaVerfuegbarkeitBedarfsDeckerRef";
			if (load)
				param = "abaVerfuegbarkeitBedarfsDeckerRefLoad";

			if (pos.GARRITIXProperties.ExistParameter(param))
				if (pos.GARRITIXProperties.ObjectValues[param] == null)
					return null;
				else
					return (BedarfsDeckerRefItem)pos.GARRITIXProperties.ObjectValues[param];
			return null;
		}

		public static void SetBedarfsDeckerRefItem(this BelegPosition pos, BedarfsDeckerRefItem deckerRef, bool load = false)
		{
			string param = "abaVerfuegbarkeitBedarfsDeckerRef";
			if (load)
				param = "abaVerfuegbarkeitBedarfsDeckerRefLoad";
			pos.GARRITIXProperties.ObjectValues[param] = deckerRef;
		}

		/// <summary>
		/// Reads the Vorgang details from the database once per position and caches them. A
		/// position without a Vorgang link gets a fresh empty item each time, and nothing is
		/// cached.
		/// </summary>
		public static VorgangDetailsItem GetVorgangDetails(this BelegPosition pos, Mandant man)
		{
			if (pos.VorgangspositionsHandle == 0)
				return new VorgangDetailsItem();

			if (!pos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitVorgangDetails"))
				pos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitVorgangDetails"] = VorgangData.GetVorgangDetails(man, pos.VorgangspositionsHandle);
			return (VorgangDetailsItem)pos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitVorgangDetails"];
		}

		/// <summary>
		/// Saved positions use Handle, new ones the HandleNew value instead.
		/// </summary>
		public static int BelPosIdNowOrNew(this BelegPosition pos)
		{
			if(pos.Handle > 0)
				return pos.Handle;
			return pos.HandleNew;
		}
        
        /// <summary>
        /// Creates a GUID on first request and keeps it in the Bag, so later calls return the same
        /// identifier. Without a Bag the result is an empty string and nothing is stored.
        /// </summary>
        public static string BelPosUuid(this BelegPosition pos)
		{
			string uuid = string.Empty;
			if (pos.Bag != null)
			{
				if (pos.Bag.ExistParameter("$uuid"))
					uuid = pos.Bag.StringValues["$uuid"];
				if (string.IsNullOrWhiteSpace(uuid))
				{
					uuid = Guid.NewGuid().ToString();
					pos.Bag.StringValues["$uuid"] = uuid;
				}
			}
			return uuid;
		}
		
		/// <summary>
		/// The new position belongs to the same parent and copies the source data. Its quantity is
		/// then rebuilt from the LagerPosition's MengeBasis, so Menge and the derived values match
		/// the split part.
		/// </summary>
		private static BelegPosition CreateBelPosTemplate(Mandant mandant, BelegPosition pos, LagerPosition lagerPos)
		{
			BelegPosition newBelPos = new BelegPosition(pos.Parent);
			newBelPos.Initialize(pos.Positionstyp);
			newBelPos.CopyData(pos);

			newBelPos.ResetMenge();
			newBelPos.MengeBasis = lagerPos.MengeBasis;
			newBelPos.RefreshMenge();
			newBelPos.RecalcMenge(mandant, true);

			// add Lagerplatz
			newBelPos.Lagerplatz.Clear();
			// A storage place is attached only when it has a place handle. Its Menge is taken from
			// the position after recalculation, so it is in the position's unit rather than the
			// base unit.
			if (lagerPos.PlatzHandle > 0)
			{
				lagerPos.Kurzbezeichnung = LagerData.LagerplatzToKurzbezeichnung(mandant, lagerPos.PlatzHandle);
				newBelPos.Lagerplatz.Add(lagerPos);
				lagerPos.Menge = newBelPos.Menge;
			}

			// Marks the position as a split result and copies the article's order, production and
			// Nachlieferung flags into the position properties for later checks.
			newBelPos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitSplittedPos"] = true.ToDBBoolean();
			newBelPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelBestellArtikel"] = newBelPos.ArtikelItem(mandant).IstBestellartikel.ToInt16();
			newBelPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelFertigungArtikel"] = newBelPos.ArtikelItem(mandant).IstFertigungsartikel.ToInt16();
			newBelPos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitArtikelNachlieferung"] = newBelPos.ArtikelItem(mandant).UserDefinedFields["USER_Nachlieferung"].Value.ToInt16();
			return newBelPos;
		}
	}
}
