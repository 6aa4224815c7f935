/*
 * Extension methods for a feedback that keep extra state in its GarritixProperties bag: the
 * quantities as first read, a cached article item, the production order the feedback belongs to
 * and, through RueckmeldungUserFieldsData, the user-field record. The setters for capture type and
 * batch id write only into that cached record. The values reach the database when the record is
 * later saved through RueckmeldungUserFieldsData.Save.
 */
namespace belnetor.Sage100.Integration.Pps
{
	using belnetor.Shared.Data;
	using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
	using Renlarex.Core.Tools;
	using belnetor.Shared.FromSage;
	using Renlarex.OfficeLine.Data.Entities.Main;
	using Renlarex.OfficeLine.Engine;
	using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
	using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
	using Renlarex.OfficeLine.Wawi.LagerEngine;
	using Renlarex.OfficeLine.Wawi.Tools;
	using System;
	using Sage100.Integration.Data;

	public static class RueckmeldungExt
	{
		/// <summary>
		/// For a saved entry the first quantity read is kept in the GARRITIX properties, so later calls
		/// return the value as loaded even after Menge is changed; unsaved entries return the live
		/// value.
		/// </summary>
		public static decimal MengeLoaded(this Rueckmeldung rm)
		{
			if (rm.RueckmeldungsHandle == 0)
				return rm.Menge;
			else
			{
				if (!rm.GarritixProperties.ExistParameter("abaMengeLoaded"))
					rm.GarritixProperties.DecimalValues["abaMengeLoaded"] = rm.Menge;
				return rm.GarritixProperties.DecimalValues["abaMengeLoaded"];
			}
		}

		/// <summary>
		/// Uses the same caching as MengeLoaded, under its own key, for MengeGut.
		/// </summary>
		public static decimal MengeGutLoaded(this Rueckmeldung rm)
		{
			if (rm.RueckmeldungsHandle == 0)
				return rm.MengeGut;
			else
			{
				if (!rm.GarritixProperties.ExistParameter("abaMengeGutLoaded"))
					rm.GarritixProperties.DecimalValues["abaMengeGutLoaded"] = rm.MengeGut;
				return rm.GarritixProperties.DecimalValues["abaMengeGutLoaded"];
			}
		}

		public static ArtikelItem ArtikelItem(this Rueckmeldung rm, Mandant man)
		{
			// A cached article is reused only when it is present and matches the feedback's
			// current article number. Otherwise the article is loaded again on the device's
			// connection and transaction, and the result is written back to the cache. A null
			// result returns null and is not cached.
			var aimeister = rm.GarritixProperties.ExistParameter("belnetorArtikelItem") ? rm.GarritixProperties.ObjectValues["belnetorArtikelItem"] as ArtikelItem : ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, rm.Artikelnummer, true);

			if (aimeister == null)
				return null;

			if (aimeister.Artikelnummer != rm.Artikelnummer)
				aimeister = Shared.Data.ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, rm.Artikelnummer, true);

			rm.GarritixProperties.ObjectValues["belnetorArtikelItem"] = aimeister;

			return aimeister;
		}

		public static RueckmeldungUserFieldsItem UserFieldsItem(this Rueckmeldung rm, Mandant man)
		{
			var ret = RueckmeldungUserFieldsData.Get(man, rm);
			return ret;
		}

		public static void SetErfassungsTyp(this Rueckmeldung rm, Mandant man, RmErfassungsTyp erfassungsTyp)
		{
			var sItem = rm.UserFieldsItem(man);

			// The type is stored only when the field definitions contain USER_ErfassungsTyp;
			// otherwise the call does nothing.
			if (sItem.UserDefinedFields.Contains("USER_ErfassungsTyp"))
				sItem.UserDefinedFields["USER_ErfassungsTyp"].Value = (short)erfassungsTyp;
		}

		public static void SetBatchId(this Rueckmeldung rm, Mandant man, int batchId)
		{
			// Overwrites any batch id already in the text.
			rm.SetBatchId(man, batchId, true);
		}

		public static void SetBatchId(this Rueckmeldung rm, Mandant man, int batchId, bool overwrite)
		{
			// Without overwrite, a GesFmBatchId marker found anywhere in Zusatztext, compared
			// case-insensitively, leaves both the text and the user field unchanged.
			if (!overwrite && Renlarex.Core.Tools.ConversionHelper.ToString(rm.Zusatztext).ToLower().Contains("GesFmBatchId=".ToLower()))
				return;

			var sItem = rm.UserFieldsItem(man);

			if (string.IsNullOrEmpty(rm.Zusatztext))
				rm.Zusatztext = "";

			// The batch id is set as a parameter in the text, and it is also copied to
			// USER_BatchId when that field exists.
			rm.Zusatztext = StringExpression.SetParameter(rm.Zusatztext, "GesFmBatchId", batchId.ToString(), true);

			if (sItem.UserDefinedFields.Contains("USER_BatchId"))
				sItem.UserDefinedFields["USER_BatchId"].Value = batchId;
		}

		public static RmErfassungsTyp GetErfassungsTyp(this Rueckmeldung rm, Mandant man)
		{
			var sItem = rm.UserFieldsItem(man);

			// A missing USER_ErfassungsTyp field gives NotDefined.
			RmErfassungsTyp? ret = sItem.UserDefinedFields.Contains("USER_ErfassungsTyp") ? sItem.UserDefinedFields["USER_ErfassungsTyp"].GetValue<RmErfassungsTyp>() : RmErfassungsTyp.NotDefined;

			if (!ret.HasValue)
				return RmErfassungsTyp.NotDefined;
			else
				return ret.Value;
		}

		public static void SetFaBeleg(this Rueckmeldung rm, Beleg faBeleg)
		{
			// SetFaBeleg and GetFaBeleg share this key. GetFaBeleg returns null when nothing was
			// set or when the stored object is not a Beleg.
			rm.GarritixProperties.ObjectValues["belnetorVerursacherBeleg"] = faBeleg;
		}

		public static Beleg GetFaBeleg(this Rueckmeldung rm)
		{
			if (!rm.GarritixProperties.ExistParameter("belnetorVerursacherBeleg"))
				return null;

			return rm.GarritixProperties.ObjectValues["belnetorVerursacherBeleg"] as Beleg;
		}

	}
}
