/*
 * Builds the named set of availability managers for a sales document and decides when only a no-op
 * manager is needed. CreateVerfuegbarkeit checks IsDummy first and checks IsKundeChargen only when
 * the document is not a dummy case. It then fills in the default and manual-call entries. The
 * result holds two entries, or three when the customer's batch flag is set.
 */
using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
	public static class AbfVerfuegbarkeitFactory
	{
		public static Dictionary<string, IAbfVerfuegbarkeitManager> CreateVerfuegbarkeit(Mandant man, Beleg beleg, Enums.BelegCheckMode checkMode)
		{
			var ret = new Dictionary<string, IAbfVerfuegbarkeitManager>();
			try
			{
				// In the dummy case the dummy manager takes the default key, so the next line adds
				// no real default manager. The batch manager is only considered for documents that
				// are not dummy cases.
				if (IsDummy(man, beleg, checkMode)) ret.Add("VerfuegarbeitkeitManagerDefault", new AbfVerfuegbarkeitManagerManagerDummy(man, beleg, checkMode));
				else if (IsKundeChargen(man, beleg.A0Konto)) ret.Add("VerfuegarbeitkeitManagerChargen", new AbfVerfuegbarkeitChargenManagerManager(man, beleg, checkMode));
				if (!ret.ContainsKey("VerfuegarbeitkeitManagerDefault")) ret.Add("VerfuegarbeitkeitManagerDefault", new AbfVerfuegbarkeitManagerManager(man, beleg, checkMode));
				// This entry is added in every case and always uses PosManualCheck, whatever mode
				// was passed in.
				if (!ret.ContainsKey("VerfuegarbeitkeitManagerDefaultManualCall")) ret.Add("VerfuegarbeitkeitManagerDefaultManualCall", new AbfVerfuegbarkeitManagerManager(man, beleg, Enums.BelegCheckMode.PosManualCheck));
				return ret;
			}
			catch (Exception)
			{
				throw;
			}
		}

		/// <summary>
		/// Any one of these conditions is enough to skip the real check. The check field on the
		/// document type is read before A0Konto is tested for blank.
		/// </summary>
		public static bool IsDummy(Mandant man, Beleg beleg, Enums.BelegCheckMode checkMode)
		{
			if (beleg.Speichermode == BelegSpeicherstatus.Buchdruck) return true;
			if (!man.PropertyManager.GetValue(250204119).ToBoolean()) return true;
			var checkField = BasicFunctions.GetCheckField(checkMode);
			// A blank check field skips this test. Otherwise a stored value of 0 for that field on
			// the document type disables the check.
			if (!string.IsNullOrWhiteSpace(checkField) && beleg.Belegart.UserProperties(man)[checkField].Value.ToInt16() == 0) return true;
			if (string.IsNullOrWhiteSpace(beleg.A0Konto)) return true;
			return false;
		}

		public static bool IsKundeChargen(Mandant man, string kunde)
		{
			var entity = EntityData.GetKontokorrentItem(man, kunde);
			// An account with no Kontokorrent entry counts as not batch-pure.
			if (entity != null) return entity.UserDefinedFields["USER_LieferungChargenrein"].Value.ToBoolean();
			return false;
		}
	}
}
