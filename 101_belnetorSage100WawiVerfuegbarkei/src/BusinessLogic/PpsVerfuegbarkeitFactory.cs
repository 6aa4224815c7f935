/*
 * Chooses the availability manager for a production order. The result always has exactly one entry
 * under the default key: a dummy when IsDummy applies, otherwise the real PPS manager.
 */
using System.Collections.Generic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
	public static class PpsVerfuegbarkeitFactory
	{
		public static Dictionary<string, IPpsVerfuegbarkeitManager> CreateVerfuegbarkeit(Mandant man, Beleg beleg, bool checkBeforeTerminieren)
		{
			var ret = new Dictionary<string, IPpsVerfuegbarkeitManager>();
			if (IsDummy(man, beleg, checkBeforeTerminieren))
			{
				ret.Add("VerfuegarbeitkeitManagerDefault", new PpsVerfuegbarkeitManagerDummy(man, beleg));
				return ret;
			}

			ret.Add("VerfuegarbeitkeitManagerDefault", new PpsVerfuegbarkeitManager(man, beleg));
			return ret;
		}

		/// <summary>
		/// For example, a check date two days after the planned start makes the order a dummy. With
		/// no valid check date the decision rests only on the mode and scheduling tests above it.
		/// </summary>
		public static bool IsDummy(Mandant man, Beleg beleg, bool checkBeforeTerminieren)
		{
			var mode = (Enums.PruefModusVerfuegbarkeitPps)man.PropertyManager.GetValue(250204114).ToInt16();
			if (mode == Enums.PruefModusVerfuegbarkeitPps.KeinePruefung) return true;
			// When called before scheduling, an order with TerminierungsArt 0 is not checked.
			if (checkBeforeTerminieren && beleg.TerminierungsArt == 0) return true;
			var standardPruefDatum = man.PropertyManager.GetValue(250204130).ToDateTime();
			if (!DateTimeHelper.IsValidDate(standardPruefDatum.Date)) return false;
			if (standardPruefDatum.Date > beleg.SollStarttermin.Date) return true;
			return false;
		}
	}
}
