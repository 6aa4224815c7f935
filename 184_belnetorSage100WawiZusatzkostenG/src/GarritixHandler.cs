/*
 * Receives every callback through Entry, which switches on the context's ListId and hands each
 * event to one private static handler, while ids matched by no case return true. The Beleg
 * handlers cast the context to the event's context type, check the Beleg or Belegposition, and
 * leave the loading, clearing, recalculating, saving and deleting of Zusatzkosten to
 * BasicFunctions, ZusatzkostenData, ZusatzkostenManager and BelegZusatzkostenHelper. The Buchung
 * and Transaktion handlers look up a BuchungsManager for the Buchung and pass the event to it,
 * returning true early when Tan, Transaktion, Buchung or manager is missing. Proxy and serializer
 * events go to GarritixProxyHandler. Most handlers log exceptions and rethrow them, and Entry
 * turns an exception into an error entry and a false result when an engine context carries an
 * "Errors" object, otherwise rethrowing it.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using Newtonsoft.Json;
using Renlarex.Core.Custom;
using Renlarex.Core.GARRITIX;
using Renlarex.Core.GARRITIX.Wawi;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Common.Units;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Engine.Common;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Utils;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegBasic.BuVerbundDarlehen;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.DataAccess;
using Renlarex.OfficeLine.Wawi.Services;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Settings.OfficeLine.ConfigurationService;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using belnetor.Sage100.Integration.Telrirel;

namespace belnetor.Sage100.Wawi.Zusatzkosten.GARRITIX
{
	/// <summary>
	/// Holds no fields and all handlers are static, so all state travels in the context passed to
	/// Entry, the only public member.
	/// </summary>
	public class GarritixHandler : IGarritixCallback
	{
		/// <summary>
		/// The two soft casts are declared before the try so that they are still in scope in the
		/// catch, where they are only used to find an error collection; for any other context type
		/// both stay null. Each case returns its handler's result, except BelegDelete and
		/// BelegRecalculate, which return nothing and are answered with true.
		/// </summary>
		public bool Entry(IGarritixContext context)
		{
			GarritixContextEngine ctxE = context as GarritixContextEngine;
			GarritixContextEngine2 ctxE2 = context as GarritixContextEngine2;
			try
			{
				// Each ordinary list id and its Vorsystem twin share one handler, so both paths
				// behave the same; changing a handler changes both.
				switch (context.ListId)
				{
					// Beleg

					case GarritixDefinitionManager.GarritixListId.BelegLoad:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemLoad:
						return BelegLoad(context);

					// Tracking loads need no Zusatzkosten work and are acknowledged with true.
					case GarritixDefinitionManager.GarritixListId.BelegLoadTracking:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemLoadTracking:
						return true;

					case GarritixDefinitionManager.GarritixListId.BelegPositionLoadForTransform:
					case GarritixDefinitionManager.GarritixListId.BelegPositionVorsystemLoadForTransform:
						return BelegPositionLoadForTransform(context);

					case GarritixDefinitionManager.GarritixListId.BelegAfterTransform:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemAfterTransform:
						return BelegAfterTransform(context);

					case GarritixDefinitionManager.GarritixListId.BelegClear:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemClear:
						return BelegClear(context);

					case GarritixDefinitionManager.GarritixListId.BelegPositionClear:
					case GarritixDefinitionManager.GarritixListId.BelegPositionVorsystemClear:
						return BelegPositionClear(context);

					case GarritixDefinitionManager.GarritixListId.BelegBeforeSave:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemBeforeSave:
						return BelegBeforeSave(context);

					case GarritixDefinitionManager.GarritixListId.BelegSave:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemSave:
						// Both save events use BelegSave; the SaveMode tells it which context type
						// to cast to and is passed on to the save helper.
						return BelegSave(context, ZkEnum.SaveMode.Datenbank);

					case GarritixDefinitionManager.GarritixListId.BelegSaveArchiv:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemSaveArchiv:
						return BelegSave(context, ZkEnum.SaveMode.Archiv);

					case GarritixDefinitionManager.GarritixListId.BelegDelete:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemDelete:
						// A failure here can only surface as an exception caught below; a normal
						// return is always reported as true.
						BelegDelete(context);
						return true;

					case GarritixDefinitionManager.GarritixListId.BelegRecalculate:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemRecalculate:
						BelegRecalculate(context);
						return true;

					case GarritixDefinitionManager.GarritixListId.BelegPositionRecalculate:
					case GarritixDefinitionManager.GarritixListId.BelegPositionVorsystemRecalculate:
						return PositionRecalculate(context);

					case GarritixDefinitionManager.GarritixListId.BelegBeforeFibuUebergabe:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemBeforeFibuUebergabe:
						return BelegBeforeFibuUebergabe(context);

					case GarritixDefinitionManager.GarritixListId.BelegAfterFibuUebergabe:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemAfterFibuUebergabe:
						return BelegAfterFibuUebergabe(context);

					case GarritixDefinitionManager.GarritixListId.BelegpositionCopyValuesAKV:
					case GarritixDefinitionManager.GarritixListId.BelegpositionCopyValuesAKVStatistik:
					case GarritixDefinitionManager.GarritixListId.BelegpositionVorsystemCopyValuesAKV:
					case GarritixDefinitionManager.GarritixListId.BelegpositionVorsystemCopyValuesAKVStatistik:
						return PositionCopyValues(context);

					// Buchungsautomat

					case GarritixDefinitionManager.GarritixListId.BuchungBeforeSave:
						return BuchungBeforeSave(context);

					case GarritixDefinitionManager.GarritixListId.BuchungAfterSave:
						return BuchungAfterSave(context);

					case GarritixDefinitionManager.GarritixListId.BuchungConfirm:
						return BuchungConfirm(context);

					case GarritixDefinitionManager.GarritixListId.BuchungClear:
						return BuchungClear(context);

					case GarritixDefinitionManager.GarritixListId.BuchungLoad:
						return BuchungLoad(context);

					case GarritixDefinitionManager.GarritixListId.TransaktionDelete:
						return TransaktionDelete(context);

					case GarritixDefinitionManager.GarritixListId.TransaktionPost:
						return TransaktionPost(context);

					case GarritixDefinitionManager.GarritixListId.TransaktionUpdate:
						return TransaktionUpdate(context);

					case GarritixDefinitionManager.GarritixListId.TransaktionReverse:
						return TransaktionReverse(context);

					case GarritixDefinitionManager.GarritixListId.AutoSerializer:
						// Serializer registration and the proxy cases below are forwarded to
						// GarritixProxyHandler, and its result is returned as is.
						return GarritixProxyHandler.RegisterAutoSerializer(context);

					// Beleg

					case GarritixDefinitionManager.GarritixListId.BelegAfterSave:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemAfterSave:
						return BelegAfterSave(context, ZkEnum.SaveMode.Datenbank);

					case GarritixDefinitionManager.GarritixListId.BelegAfterDelete:
					case GarritixDefinitionManager.GarritixListId.BelegVorsystemAfterDelete:
						return BelegAfterDelete(context);


					// GARRITIX - Proxy

					case GarritixDefinitionManager.GarritixListId.BelegToBelegContainer:
					case GarritixDefinitionManager.GarritixListId.BelegToBelegProxyContainer:
						return GarritixProxyHandler.BelegToContainer(context);

					case GarritixDefinitionManager.GarritixListId.BelegContainerToBeleg:
					case GarritixDefinitionManager.GarritixListId.BelegProxyContainerToBeleg:
						return GarritixProxyHandler.ContainerToBeleg(context);

					case GarritixDefinitionManager.GarritixListId.BelegPositionToBelegProxyPositionContainer:
					case GarritixDefinitionManager.GarritixListId.BelegPositionToBelegProxyPositionContainer_V2711:
						return GarritixProxyHandler.BelegPositionToContainerPosition(context);

					case GarritixDefinitionManager.GarritixListId.BelegProxyPositionContainerToBelegPosition:
					case GarritixDefinitionManager.GarritixListId.BelegProxyPositionContainerToBelegPosition_V711:
						return GarritixProxyHandler.ContainerPositionToBelegPosition(context);

					case GarritixDefinitionManager.GarritixListId.BelegProxyBeforeLoad:
					case GarritixDefinitionManager.GarritixListId.BelegProxyBeforeLoad_V711:
						// The proxy BeforeLoad events are acknowledged with true without any work.
						return true;

					case GarritixDefinitionManager.GarritixListId.BelegServiceBeforeServiceCall:
					case GarritixDefinitionManager.GarritixListId.BelegServiceBeforeServiceCall_V711:
						return GarritixProxyHandler.BelegServiceCall(context);
				}

				// List ids matched by no case are ignored and reported as successful.
				return true;
			}
			catch (Exception ex)
			{
				// Message format: class name, "::", method name, ListId and Listname in quotes,
				// then the exception text, e.g. "GarritixHandler::Entry (ListId/Listname:
				// 'BelegSave' / 'x'): text".
				string sInfo = typeof(GarritixHandler).Name + "::" + MethodBase.GetCurrentMethod().Name + " (ListId/Listname: '" + context.ListId.ToString() + "' / '" + context.Listname + "'): " + ex.Message;

				TraceLog.LogError(sInfo);

				ApplicationStateInfo applicationsStateInfo = null;
				// The error collection comes from the first engine context whose ParameterBag
				// holds a non-null "Errors" object; GarritixContextEngine is checked before
				// GarritixContextEngine2.
				if (ctxE != null && ctxE.ParameterBag.ExistParameter("Errors") && ctxE.ParameterBag.ObjectValues["Errors"] != null)
				{
					applicationsStateInfo = (ApplicationStateInfo)ctxE.ParameterBag.ObjectValues["Errors"];
				}
				else if (ctxE2 != null && ctxE2.ParameterBag.ExistParameter("Errors") && ctxE2.ParameterBag.ObjectValues["Errors"] != null)
				{
					applicationsStateInfo = (ApplicationStateInfo)ctxE2.ParameterBag.ObjectValues["Errors"];
				}

				// With an error collection, the exception becomes error 25020 with its message
				// (plus stack trace only in debug mode) and the call returns false; without one,
				// the bare throw rethrows the original exception with its stack trace kept.
				if (applicationsStateInfo != null)
				{
					String strErrMsg = CommonSettings.IsDebugMode ? "Message: " + ex.Message + " | StackTrace: " + ex.StackTrace : ex.Message;
					applicationsStateInfo.AppendError(25020, strErrMsg);
					return false;
				}

				throw;
			} /* try */
		} /* Entry() */


		#region BELEG

		#region BELEG CLEAR

		/// <summary>
		/// BelegClear
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegClear(IGarritixContext context)
		{
			// The direct cast throws InvalidCastException for a context of another type, which
			// Entry's catch then handles.
			GarritixContextBeleg GarritixCtx = (GarritixContextBeleg)context;
			Mandant man = GarritixCtx.Mandant;
			Beleg beleg = GarritixCtx.Beleg;

			// This check runs before the try, so the exception is not logged here, only by Entry.
			if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");

			try
			{
				// Empties the Zusatzkosten collection held for the Beleg.
				ZusatzkostenCollection zkColl = BasicFunctions.GetBelegZusatzkosten(man, beleg);
				zkColl.Clear();

				// The references helper is cleared only when the Beleg already has one, as
				// reported by BelegHatZusatzkostenBelegReferenzenHelper; a Beleg without one is
				// left as it is.
				if (BasicFunctions.BelegHatZusatzkostenBelegReferenzenHelper(beleg))
				{
					BelegReferenzenHelper hlpBelegReferenzen = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(man, beleg);
					hlpBelegReferenzen.Clear();
				}

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		} /* BelegClear() */

		#endregion BELEG CLEAR


		#region BELEG POSITON CLEAR

		/// <summary>
		/// BelegPositionClear
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegPositionClear(IGarritixContext context)
		{
			// Both the position and its Beleg must be set; the checks run before the try, so their
			// exceptions are logged only by Entry.
			GarritixContextBelegPosition ctx = (GarritixContextBelegPosition)context;
			Mandant man = ctx.Mandant;
			BelegPosition bp = ctx.BelegPosition;
			Beleg beleg = ctx.Beleg;

			if (bp == null) throw new OfficeLineException("Belegposition nicht angegeben.");
			if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");

			try
			{
				// Dummy pallets of the position are removed first, before its Zusatzkosten are
				// gathered.
				BasicFunctions.RemoveDummyPalettenManager(man, bp);

				// The manager is looked up through the position's parent Beleg and supplies both
				// the Beleg-wide collection and the list of items linked to this position.
				ZusatzkostenManager zkMgr = BasicFunctions.GetZusatzkostenManager(man, bp.Parent);
				ZusatzkostenCollection zusatzkostenBelegColl = zkMgr.GetBelegZusatzkosten(man, beleg);
				IList<ZusatzkostenItem> zusatzkostenPosColl = zkMgr.GetPositionZusatzkosten(man, bp);

				// The key is read before ResetBelegPositionKey runs further down, because the
				// split matching in the loop depends on it.
				string sBpKey = BasicFunctions.GetBelegPositionKey(bp);    // GUID

				// Zusatzkosten aus Beleg entfernen
				for (int i = (zusatzkostenPosColl.Count - 1); i >= 0; i--)
				{
					// Both loops run from the end so that removing the current element does not
					// shift the ones still to visit. Example: an item with splits for positions A
					// and B, this position being A, loses split A and is kept for B; with only
					// split A it loses its last split and is dropped from the Beleg collection.
					ZusatzkostenItem zk = zusatzkostenPosColl[i];
					for (int j = (zk.ZusatzkostenSplit.Count - 1); j >= 0; j--)
					{
						ZusatzkostenSplitItem zkSplit = zk.ZusatzkostenSplit[j];
						// A blank key removes no split; an item that had no splits to begin with
						// is still dropped from the Beleg collection by the check below.
						if ((!string.IsNullOrWhiteSpace(sBpKey)) && (zkSplit.ParentPosInfo.PosKeyGuid == sBpKey))
							zk.ZusatzkostenSplit.Remove(zkSplit);
					}

					if (!zk.ZusatzkostenSplit.Any())
						zusatzkostenBelegColl.Remove(zk);
				}

				// The position's own list is emptied after the loop, whether or not its items were
				// kept for other positions.
				zusatzkostenPosColl.Clear();

				// ZusatzkostenBelegReferenzen entfernen
				if (bp.Positionstyp == Positionstyp.Artikel)
				{
					// Only Artikel positions get their reference helper cleared and their key
					// reset; other position types keep their key.
					if (BasicFunctions.PositionHatZusatzkostenBelegReferenzenHelper(bp))
					{
						BelegReferenzenHelper hlpBelegReferenzen = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(man, bp);
						hlpBelegReferenzen.Clear();
					}

					// The key is reset last, once every split that matched it is gone.
					BasicFunctions.ResetBelegPositionKey(bp);
				}

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		} /* BelegPositionClear() */
		#endregion BELEGPOSITION CLEAR


		#region BELEG BEFORE SAVE
		/// <summary>
		/// BelegBeforeSave
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegBeforeSave(IGarritixContext context)
		{
			GarritixContextBelegBeforeSave GarritixCtx = (GarritixContextBelegBeforeSave)context;
			Mandant man = GarritixCtx.Mandant;
			Beleg beleg = GarritixCtx.Beleg;
			// A fresh collector for this call; the helper writes its findings here, and they are
			// copied out only when it reports failure.
			ApplicationStateInfo appStateInfo = new ApplicationStateInfo();

			if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");

			try
			{
				// A false result from the helper cancels the save: the errors go to the Beleg,
				// Cancel is set to -1 whether or not the parameter existed, the errors are also
				// copied into the context's Errors object when one is present, and false is
				// returned.
				if (!BelegZusatzkostenHelper.BelegBeforeSave(man, beleg, appStateInfo))
				{
					appStateInfo.CopyTo(beleg.Errors);

					// Speichern abbrechen
					if (GarritixCtx.ParameterBag.ExistParameter("Cancel"))
						GarritixCtx.ParameterBag.ShortValues["Cancel"] = -1;
					else
						GarritixCtx.ParameterBag.ShortValues["Cancel"] = -1;

					// ApplicationsStateInfo ins ParameterBag schreiben
					if (GarritixCtx.ParameterBag.ExistParameter("Errors"))
					{
						// The cast gives null when the parameter holds null, which is checked
						// before copying.
						ApplicationStateInfo appStateBag = (ApplicationStateInfo)GarritixCtx.ParameterBag.ObjectValues["Errors"];
						if (appStateBag != null)
							appStateInfo.CopyTo(appStateBag);
					}

					return false;
				}

				return true;
			}
			catch (Exception ex)
			{
				// Exceptions are recorded on the Beleg as well as in the trace log before being
				// rethrown, so Entry may still turn them into a false result.
				TraceLog.LogException(ex);
				beleg.Errors.AppendException(ex);
				throw;
			}
		} /* BelegBeforeSave() */
		#endregion BELEG BEFORE SAVE


		#region BELEG LOAD
		/// <summary>
		/// BelegLoad
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegLoad(IGarritixContext context)
		{
			GarritixContextBeleg GarritixCtx = (GarritixContextBeleg)context;
			Mandant man = GarritixCtx.Mandant;
			Beleg beleg = GarritixCtx.Beleg;

			if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");

			try
			{
				// isTransform is false for a normal load; only BelegPositionLoadForTransform
				// passes true.
				LoadZusatzkosten(man, beleg, false);
				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				beleg.Errors.AppendException(ex);
				throw;
			}
		} /* BelegLoad() */

		// Lädt die Zusatzkosten aus der Datenbank.
		private static void LoadZusatzkosten(Mandant man, Beleg beleg, bool isTransform)
		{
			// Fills the collection held for the whole Beleg from the database through
			// ZusatzkostenData.
			ZusatzkostenCollection colZusatzkosten = BasicFunctions.GetBelegZusatzkosten(man, beleg);
			ZusatzkostenData.LoadZusatzkosten(man, colZusatzkosten, beleg, isTransform);
		}

		/// <summary>
		/// Position overload: fills the parent Beleg's collection, with the position passed on to
		/// ZusatzkostenData.
		/// </summary>
		private static void LoadZusatzkosten(Mandant man, BelegPosition pos, bool isTransform)
		{
			ZusatzkostenCollection colZusatzkosten = BasicFunctions.GetBelegZusatzkosten(man, pos.Parent);
			ZusatzkostenData.LoadZusatzkosten(man, colZusatzkosten, pos, isTransform);
		}

		/// <summary>
		/// BelegPositionLoadForTransform
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegPositionLoadForTransform(IGarritixContext context)
		{
			GarritixContextBelegPosition GarritixCtx = (GarritixContextBelegPosition)context;
			Mandant man = GarritixCtx.Mandant;
			BelegPosition pos = GarritixCtx.BelegPosition;

			// The check runs before the try, so its exception is logged only by Entry.
			if (pos == null) throw new OfficeLineException("Belegposition nicht angegeben.");

			try
			{
				// Original-Beleg prüfen
				Belegart ubelegart = pos.Parent.Belegart;
				// The user property USER_UebernahmeZusatzkostenVorbeleg is read from the Belegart
				// of the position's parent Beleg; when it is false the position is accepted with
				// true and nothing is loaded.
				if (ubelegart.UserProperties(man)["USER_UebernahmeZusatzkostenVorbeleg"].Value.ToBoolean() == false) return true;

				// Zusatzkosten aus der Datenbank laden.
				LoadZusatzkosten(man, pos, true);

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		} /* BelegPositionLoadForTransform() */

		#endregion BELEG LOAD


		#region BELEG AFTER TRANSFORM
		/// <summary>
		/// Verarbeitung nach 1-zu-1-Transformation für einen Beleg durchführen.
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegAfterTransform(IGarritixContext context)
		{
			// The new Beleg and its UrsprungBeleg must both be set; they are checked before the
			// try, so these exceptions go straight to Entry.
			GarritixContextBelegProxyAfterTransform ctx = (GarritixContextBelegProxyAfterTransform)context;

			Mandant man = ctx.Mandant;
			Beleg beleg = ctx.Beleg;
			if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");
			Beleg ubeleg = ctx.UrsprungBeleg;
			if (ubeleg == null) throw new OfficeLineException("Ursprungs-Beleg nicht angegeben.");

			try
			{
				// Belegart prüfen
				Belegart ubelegart = beleg.Belegart;
				// The property is read from the Belegart of the target Beleg; when it is false,
				// Zusatzkosten are not taken over and the call still succeeds.
				if (ubelegart.UserProperties(man)["USER_UebernahmeZusatzkostenVorbeleg"].Value.ToBoolean() == false) return true;

				// Zusatzkosten aus dem Ursprungs-Beleg übernehmen.
				BelegZusatzkostenHelper.AfterTransformZusatzkosten(man, beleg, ubeleg);

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		} /* BelegAfterTransform() */
		#endregion BELEG AFTER TRANSFORM


		#region BELEG BEFORE FIBUUEBERGABE
		/// <summary>
		/// BelegBeforeFibuUebergabe
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegBeforeFibuUebergabe(IGarritixContext context)
		{
			// No Zusatzkosten work is done before the Fibu handover; the call always returns true.
			try
			{
				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		} /* BelegBeforeFibuUebergabe() */
		#endregion BELEG BEFORE FIBUUEBERGABE


		#region BELEG AFTER FIBUUEBERGABE
		/// <summary>
		/// BelegAfterFibuUebergabe
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegAfterFibuUebergabe(IGarritixContext context)
		{
			// Entry reads context.ListId before dispatching, so a call through Entry never arrives
			// here with null; otherwise the method only returns true.
			if (context == null) throw new ArgumentNullException("context");

			return true;
		} /* BelegAfterFibuUebergabe() */
		#endregion BELEG AFTER FIBUUEBERGABE


		#region BELEG SAVE

		/// <summary>
		/// BelegSave
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <param name="saveMode">Speichermodus (Datenbank oder Archiv)</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegSave(IGarritixContext context, ZkEnum.SaveMode saveMode)
		{
			// beleg is declared outside the try so that the catch can attach the exception to it
			// once it is known.
			Beleg beleg = null;
			GarritixContextBeleg garritixContextBeleg = null;
			GarritixContextBelegSaveArchiv garritixContextBelegSaveArchiv = null;

			try
			{
				// The SaveMode decides the cast: Datenbank expects GarritixContextBeleg, Archiv
				// expects GarritixContextBelegSaveArchiv and reads its BelegSaveArchiv; a context
				// of the wrong type throws InvalidCastException, which is logged here.
				if (saveMode == ZkEnum.SaveMode.Datenbank)
					garritixContextBeleg = (GarritixContextBeleg)context;
				else if (saveMode == ZkEnum.SaveMode.Archiv)
					garritixContextBelegSaveArchiv = (GarritixContextBelegSaveArchiv)context;

				Mandant man = null;
				if (garritixContextBeleg != null)
				{
					man = garritixContextBeleg.Mandant;
					beleg = garritixContextBeleg.Beleg;
					if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");
				}
				else if (garritixContextBelegSaveArchiv != null)
				{
					man = garritixContextBelegSaveArchiv.Mandant;
					beleg = garritixContextBelegSaveArchiv.BelegSaveArchiv;
					if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");
				}
				else
				{
					// Reached when neither context variable was assigned, for example for a
					// SaveMode value other than Datenbank or Archiv.
					throw new OfficeLineException(string.Format(Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Beleg konnte nicht ermittelt werden."));
				}

				// The helper's result is returned unchanged, so a false from it reaches Entry's
				// caller as false.
				return BelegZusatzkostenHelper.BelegSaveZusatzkosten(man, beleg, saveMode);
			}
			catch (Exception x)
			{
				TraceLog.LogException(x);
				if (beleg != null)
					beleg.Errors.AppendException(x);
				throw;
			} /* try-catch */
		} /* BelegSave */
		#endregion BELEG SAVE


		#region BELEG AFTER SAVE

		/// <summary>
		/// BelegAfterSave
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegAfterSave(IGarritixContext context, ZkEnum.SaveMode saveMode)
		{
			GarritixContextBelegProxyAfterSave garritixContextBelegProxyAfterSave = null;

			// Archiv saves need no after-save work and return true at once; only Datenbank goes
			// on.
			if (saveMode == ZkEnum.SaveMode.Datenbank)
			{
				garritixContextBelegProxyAfterSave = context as GarritixContextBelegProxyAfterSave;
			}
			else if (saveMode == ZkEnum.SaveMode.Archiv)
			{
				return true;
			}

			// The soft cast means a context of another type, or any SaveMode other than the two
			// handled, ends in this exception rather than an InvalidCastException.
			if (garritixContextBelegProxyAfterSave == null) throw new OfficeLineException(string.Format(Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Beleg konnte nicht ermittelt werden."));

			Mandant man = garritixContextBelegProxyAfterSave.Mandant;
			Beleg beleg = garritixContextBelegProxyAfterSave.Beleg;
			if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");

			// There is no try here: exceptions from the helper reach Entry directly, and the
			// helper is given beleg.Errors as its error collection.
			return BelegZusatzkostenHelper.BelegAfterSave(man, beleg, saveMode, true, true, beleg.Errors);
		}
		#endregion BELEG AFTER SAVE

		#region BELEG AFTER DELETE

		/// <summary>
		/// BelegDelete
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		private static void BelegDelete(IGarritixContext context)
		{
			GarritixContextBeleg GarritixCtx = (GarritixContextBeleg)context;
			// The Beleg is passed on without a null check, and there is no catch, so exceptions go
			// straight to Entry's catch.
			BelegZusatzkostenHelper.BelegDeleteZusatzkosten(GarritixCtx.Mandant, GarritixCtx.Beleg);
		} /* BelegDelete */

		/// <summary>
		/// BelegAfterDelete.
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BelegAfterDelete(IGarritixContext context)
		{
			GarritixContextBelegProxyAfterDelete GarritixCtx = context as GarritixContextBelegProxyAfterDelete;
			// A context that is not GarritixContextBelegProxyAfterDelete fails with the Loeschen
			// error message instead of an InvalidCastException.
			if (GarritixCtx == null) throw new OfficeLineException(string.Format(Resources.ZusatzkostenLoeschenFehlgeschlagenX0, "Beleg konnte nicht ermittelt werden."));

			// Hinweis: Das Löschen muß für den Readonly-Modus im AfterDelete-GARRITIX gemacht werden.
			// Anderens werden die Zusatzkosten im Arberabgleich gelöscht ... .
			return BelegZusatzkostenHelper.BelegAfterDelete(GarritixCtx.Mandant, GarritixCtx.Beleg, true, GarritixCtx.Beleg.Errors);
		} /* BelegAfterDelete() */
		#endregion BELEG AFTER DELETE


		#region BELEG RECALCULATE
		/// <summary>
		/// Belegposten neu berechnen.
		/// </summary>
		/// <remarks>
		/// Die serverseitige Neuberechnung auf den Positionen funktioniert nicht bzw. nicht ausreichend.
		/// </remarks>
		/// <param name="context">Übergabe-Kontext</param>
		private static void BelegRecalculate(IGarritixContext context)
		{
			// Because of the soft cast and the null-conditional reads, a wrong context type ends
			// in the same "Beleg nicht angegeben" exception as a missing Beleg.
			GarritixContextBeleg ctx = context as GarritixContextBeleg;
			Mandant man = ctx?.Mandant;
			Beleg beleg = ctx?.Beleg;
			if (beleg == null) throw new OfficeLineException("Beleg nicht angegeben.");

			try
			{
				// With the Zusatzkosten mode Off for this Belegart Kennzeichen and Erfassungsart,
				// nothing is recalculated.
				if (BasicFunctions.GetBelegartZusatzkostenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) == ZkEnum.ZusatzkostenBelegartModus.Off)
					return;

				// Hinweis: Die Zusatzkosten werden nicht aus der Datenbank geladen, sondern vom GARRITIX (frisch) mitgeliefert.
				ZusatzkostenCollection zusatzkostenColl = BasicFunctions.GetBelegZusatzkosten(man, beleg);
				ZusatzkostenManager.RecalcZusatzkosten(man, zusatzkostenColl, beleg, true);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* BelegRecalculate() */
		#endregion BELEG RECALCULATE


		#region BELEGPOSITION RECALCULATE
		/// <summary>
		/// Belegpositionsposten neu berechnen.
		/// </summary>
		/// <remarks>
		/// Die serverseitige Neuberechnung auf den Positionen funktioniert nicht bzw. nicht ausreichend.
		/// </remarks>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool PositionRecalculate(IGarritixContext context)
		{
			GarritixContextBelegPosition ctx = (GarritixContextBelegPosition)context;
			Mandant man = ctx.Mandant;
			BelegPosition bp = ctx.BelegPosition;
			// The check runs before the try, so its exception is logged only by Entry.
			if (bp == null) throw new OfficeLineException("Belegposition nicht angegeben.");

			try
			{
				// Bei Fremdkosten wird die Position nicht berechnet.
				// Alternativ kann der Position direkt ein Fremdkosten-Wert zugewiesen werden.
				if (bp.Positionstyp != Positionstyp.Artikel) return true;

				// The mode is looked up with the Belegart Kennzeichen of the parent Beleg but the
				// Erfassungsart of the position itself.
				if (BasicFunctions.GetBelegartZusatzkostenModus(man, bp.Parent.Belegart.Kennzeichen, bp.Erfassungsart) == ZkEnum.ZusatzkostenBelegartModus.Off)
					return true;

				// Rahmenverträge der Position aktualisieren.
				ZusatzkostenManager zkMgr = BasicFunctions.GetZusatzkostenManager(man, bp.Parent);
				// Only Artikel positions with an active mode reach this refresh, which uses the
				// manager of the parent Beleg.
				BelegZusatzkostenHelper.RefreshPositionRahmenvertraege(man, zkMgr, bp);

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* PositionRecalculate() */
		#endregion BELEGPOSITION RECALCULATE


		#region BELEGPOSITION COPY VALUES
		/// <summary>
		/// Belegposition --> Belegposition
		/// </summary>
		/// <remarks>
		/// Berechnungsmethode (AKV, AKV-Statistik), EKV (ggf.), EK (ggf.).
		/// </remarks>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool PositionCopyValues(IGarritixContext context)
		{
			// Both positions must be set; after the checks the method returns true on every path
			// and copies no values itself.
			GarritixContextBelegPositionCopy ctx = (GarritixContextBelegPositionCopy)context;
			BelegPosition bpFrom = ctx.PositionFrom;
			if (bpFrom == null) throw new OfficeLineException("Belegposition nicht angegeben.");
			BelegPosition bpTo = ctx.PositionTo;
			if (bpTo == null) throw new OfficeLineException("Belegposition nicht angegeben.");

			try
			{
				if ((bpFrom.Positionstyp != Positionstyp.Artikel) && (bpTo.Positionstyp == Positionstyp.Artikel))
					return true;

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* PositionCopyValues() */
		#endregion BELEGPOSITION COPY VALUES


		#endregion BELEG


		#region BUCHUNGSAUTOMAT

		#region BUCHUNG - BUCHUNG - BEFORE SAVE
		/// <summary>
		/// BuchungBeforeSave
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BuchungBeforeSave(IGarritixContext context)
		{
			try
			{
				// The cast sits inside the try, so a context of the wrong type is logged here as
				// well as in Entry.
				GarritixContextBuchungTan GarritixCtx = (GarritixContextBuchungTan)context;
				Mandant man = GarritixCtx.Mandant;
				Buchung buchung = GarritixCtx.Buchung;
				int tan = GarritixCtx.Tan;

				// With no Buchung, or no BuchungsManager for it, there is nothing to do and the
				// save goes on.
				if (buchung == null) return true;

				BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
				if (mgr == null) return true;

				// Errors already held by the manager stop the save with error 25020 and their
				// summary; Entry turns this into false only when the context is an engine context
				// with an "Errors" object, otherwise it is rethrown.
				if (mgr.Errors.NumberOfErrors > 0)
					throw new OfficeLineException(25020, mgr.Errors.GetDescriptionSummary());

				// The before-save step runs only for a positive BuchungsErfassungsId; with 0 or
				// less the Buchung is passed through untouched.
				if (mgr.GetBuchungsErfassungsId() > 0)
					mgr.ExecuteBuchungBeforeSave(buchung, tan);

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		} /* BuchungBeforeSave() */
		#endregion BUCHUNG - BUCHUNG - BEFORE SAVE


		#region BUCHUNG - BUCHUNG - AFTER SAVE
		/// <summary>
		/// BuchungAfterSave
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BuchungAfterSave(IGarritixContext context)
		{
			// Unlike BuchungBeforeSave, the cast happens outside the try, so a wrong context type
			// is logged only by Entry.
			GarritixContextBuchungTan GarritixCtx = (GarritixContextBuchungTan)context;
			Mandant man = GarritixCtx.Mandant;
			Buchung buchung = GarritixCtx.Buchung;
			int tan = GarritixCtx.Tan;

			try
			{
				if (buchung == null) return true;

				BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
				if (mgr == null) return true;

				if (mgr.Errors.NumberOfErrors > 0)
					throw new OfficeLineException(25020, mgr.Errors.GetDescriptionSummary());

				// Same gating as before save: pending manager errors throw, and the after-save
				// step needs a positive BuchungsErfassungsId.
				if (mgr.GetBuchungsErfassungsId() > 0)
					mgr.ExecuteBuchungAfterSave(buchung, tan);

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		} /* BuchungAfterSave() */
		#endregion BUCHUNG - BUCHUNG - AFTER SAVE


		#region BUCHUNG - BUCHUNG - CONFIRM
		/// <summary>
		/// BuchungConfirm
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BuchungConfirm(IGarritixContext context)
		{
			GarritixContextBuchungErrors GarritixCtx = (GarritixContextBuchungErrors)context;
			Mandant man = GarritixCtx.Mandant;
			Buchung buchung = GarritixCtx.Buchung;
			// The context's own error collection is handed to ExecuteBuchungConfirm below.
			ApplicationStateInfo appStateInfo = GarritixCtx.Errors;

			try
			{
				if (buchung == null) return true;

				BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
				if (mgr == null) return true;

				if (mgr.Errors.NumberOfErrors > 0)
					throw new OfficeLineException(25020, mgr.Errors.GetDescriptionSummary());

				// Unlike the save handlers, confirm runs without checking the
				// BuchungsErfassungsId.
				mgr.ExecuteBuchungConfirm(buchung, appStateInfo);
				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* BuchungConfirm */
		#endregion BUCHUNG - BUCHUNG - CONFIRM


		#region BUCHUNG - BUCHUNG - CLEAR
		/// <summary>
		/// BuchungClear
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BuchungClear(IGarritixContext context)
		{
			GarritixContextBuchung GarritixCtx = (GarritixContextBuchung)context;
			Mandant man = GarritixCtx.Mandant;
			Buchung buchung = GarritixCtx.Buchung;

			try
			{
				if (buchung == null) return true;

				BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
				if (mgr == null) return true;

				// Clear runs without checking manager errors or the BuchungsErfassungsId, so a
				// Buchung whose manager holds errors is still cleared.
				mgr.ExecuteBuchungClear(buchung);
				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* BuchungClear */
		#endregion BUCHUNG - BUCHUNG - CLEAR


		#region BUCHUNG - BUCHUNG - LOAD
		/// <summary>
		/// BuchungLoad
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool BuchungLoad(IGarritixContext context)
		{
			try
			{
				GarritixContextBuchungTan GarritixCtx = (GarritixContextBuchungTan)context;
				Mandant man = GarritixCtx.Mandant;
				Buchung buchung = GarritixCtx.Buchung;
				int tan = GarritixCtx.Tan;

				if (buchung == null) return true;

				BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
				// A null manager is skipped by the null-conditional call; the load is reported as
				// successful either way.
				mgr?.ExecuteBuchungLoad(buchung, tan);

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* BuchungLoad */
		#endregion BUCHUNG - BUCHUNG - LOAD

		#endregion BUCHUNGSAUTOMAT


		#region BUCHUNGSAUTOMAT TRANSAKTION


		/// <summary>
		/// Methode wird aufgerufen, wenn Transaktionen gelöscht werden.
		/// Dabei werden Zusatzkostenpositionen inder Assemblierung15 gelöscht.
		/// Ebenso wird Initialbuchung und alle Folgebuchungen gelöscht
		/// </summary>
		/// <param name="context"></param>
		/// <returns></returns>
		private static bool TransaktionDelete(IGarritixContext context)
		{
			try
			{
				GarritixContextTransaktionTanStateAttribAdresse GarritixCtx = (GarritixContextTransaktionTanStateAttribAdresse)context;
				Mandant man = GarritixCtx.Mandant;
				int tan = GarritixCtx.Tan;
				Transaktion transaktion = GarritixCtx.Transaktion;

				// A Tan of 0 or a missing Transaktion leaves nothing to delete and returns true.
				if (tan == 0) return true;
				if (transaktion == null) return true;

				Buchung buchung = transaktion.Buchung;
				// Without a Buchung the delete is refused when Rueckstellungsbuchungen exist for
				// the Tan: a count of 2 throws error 25020, a count of 0 lets the delete go ahead.
				if (buchung == null)
				{
					int anzahlRueckstellungsbuchungen = BuchungsManagerData.GetAnzahlRueckstellungsbuchungen(man, tan, false);
					// The format string has no placeholder, so the empty argument is ignored and
					// the text is used as written.
					if (anzahlRueckstellungsbuchungen > 0) throw new OfficeLineException(25020, string.Format("Buchung kann nicht gelöscht werden. Es wurden Rückstellungen und/oder  Auflösungsbuchungen erfasst.", ""));
				}
				else
				{
					// With a Buchung, the delete goes to its manager along with the Transaktion
					// and Tan; no manager means nothing to do.
					BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
					if (mgr == null) return true;
					mgr.ExecuteTransaktionDelete(transaktion, tan);
				}

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* TransaktionDelete */


		/// <summary>
		/// Storno der Buchung bzw. der Transaktion
		/// Ausgelöst im TabMouseMenu in GarritixEntry des Buchungsautomaten
		/// </summary>
		/// <param name="context"></param>
		/// <returns></returns>
		private static bool TransaktionReverse(IGarritixContext context)
		{
			try
			{
				GarritixContextTanTan2 GarritixCtx = (GarritixContextTanTan2)context;
				Mandant man = GarritixCtx.Mandant;
				int tan = GarritixCtx.Tan;
				int tan2 = GarritixCtx.Tan2;

				Buchung buchung;
				// The Transaktion is loaded fresh by Tan rather than taken from the context; a
				// failed load throws, e.g. Tan 42 gives "Transaktion (42) laden fehlgeschlagen.".
				Transaktion transaktion = new Transaktion(man);
				if (transaktion.Load(tan))
					buchung = transaktion.Buchung;
				else
					throw new OfficeLineException(25020, string.Format("Transaktion ({0}) laden fehlgeschlagen.", tan));

				// A loaded Transaktion without a Buchung is not reversed and returns true.
				if (buchung == null) return true;

				BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
				// Tan and Tan2 are passed unchanged to the manager's reverse step; a null manager
				// is skipped.
				mgr?.ExecuteTransaktionReverse(tan, tan2);

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* TransaktionReverse */


		/// <summary>
		/// Transaktion posten.
		/// </summary>
		/// <remarks>
		/// Ausgelöst in TabMouseMenu in GarritixEntry des Buchungsautomaten.
		/// 
		/// Zusatzkosten-Taste wird nur angezeigt, wenn die Buchung noch nicht gebucht worden ist.
		/// </remarks>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool TransaktionPost(IGarritixContext context)
		{
			try
			{
				// The cast is inside the try, so a context of another type is logged here before
				// Entry sees it.
				GarritixContextTransaktionBuchungTanPost GarritixCtx = (GarritixContextTransaktionBuchungTanPost)context;
				Mandant man = GarritixCtx.Mandant;
				int tan = GarritixCtx.Tan;
				Transaktion transaktion = GarritixCtx.Transaktion;
				Buchung buchung = GarritixCtx.Buchung;
				bool post = GarritixCtx.Post;

				// A Tan of 0 or a missing Transaktion or Buchung skips the post with true.
				if (tan == 0) return true;
				if (transaktion == null) return true;
				if (buchung == null) return true;

				BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
				// The Post flag from the context goes to the manager unchanged; a null manager is
				// skipped.
				mgr?.ExecuteTransaktionPost(transaktion, tan, post);

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		} /* TransaktionPost() */


		/// <summary>
		/// TransaktionUpdate
		/// </summary>
		/// <param name="context">Übergabe-Kontext</param>
		/// <returns>true = erfolgreich, false = abgebrochen</returns>
		private static bool TransaktionUpdate(IGarritixContext context)
		{
			try
			{
				GarritixContextTransaktionBuchungTan GarritixCtx = (GarritixContextTransaktionBuchungTan)context;
				Mandant man = GarritixCtx.Mandant;
				int tan = GarritixCtx.Tan;
				Transaktion transaktion = GarritixCtx.Transaktion;
				Buchung buchung = GarritixCtx.Buchung;

				// Same guards as TransaktionPost: a Tan of 0, no Transaktion or no Buchung return
				// true without an update.
				if (tan == 0) return true;
				if (transaktion == null) return true;
				if (buchung == null) return true;

				BuchungsManager mgr = BasicFunctions.GetBuchungsManager(man, buchung);
				// The update is handed to the manager with the Transaktion and Tan; a null manager
				// is skipped and the call still reports success.
				mgr?.ExecuteTransaktionUpdate(transaktion, tan);
				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			} /* try-catch */
		} /* TransaktionUpdate */
		#endregion BUCHUNGSAUTOMAT TRANSAKTION

	}
}
