/*
 * Routes document-proxy callbacks to creating or filling a document. Entry picks a path by list id
 * and casts the context to the service-call context. HandleBelegProxyServiceCall then branches on
 * the service-call name. The Stammdaten path reads values packed into a SubAction parameter,
 * creates a new document and builds it with BelegBuilder. The Belegerfassung path reads ConnID and
 * Liefertermin directly and fills the document already on the context. Each handler catches and
 * logs its own exceptions, so Entry still returns true after a logged handler failure.
 */
using Renlarex.OfficeLine.Shared.Customizing;

namespace belnetor.Sage100.Wawi.Artikelschnellerfassung.GARRITIX
{
	/// <summary>
	/// Hook for the document-proxy GARRITIX points; only the before- and after-create-document lists are
	/// handled, and every other list id returns false.
	/// </summary>
	public class GarritixHandler : IGarritixCallback
	{
		public bool Entry(IGarritixContext context)
		{
			Integration.Logging.TraceLog.LogVerbose("BEGIN GarritixHandler.Entry");
			try
			{
				switch (context.ListId)
				{
					// Both lists run the same handler, so only the service-call name decides what
					// happens at either point; a failed cast lands in the catch below and returns
					// false.
					case GarritixDefinitionManager.GarritixListId.GARRITIX_Belegproxy_BeforeCreateBelegObjektWawi:
						{
							this.HandleBelegProxyServiceCall((Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall)context);
							break;
						}
					case GarritixDefinitionManager.GarritixListId.GARRITIX_Belegproxy_AfterCreateBelegObjektWawi:
						{
							this.HandleBelegProxyServiceCall((Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall)context);
							break;
						}
					default:
						{
							return false;
						}
				}
				// True means the list id was recognised, not that the document work succeeded.
				return true;
			}
			catch (System.Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
				return false;
			}
			finally
			{
				Integration.Logging.TraceLog.LogVerbose("END GarritixHandler.Entry");
			}
		}

		private void HandleBelegProxyServiceCall(Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall context)
		{
			try
			{
				// Any other service-call name is ignored. The comparison is ordinal and
				// case-sensitive.
				if (context.ServiceCall == "abaHistorieCreateBelegBelegerfassung")
				{
					this.HandleBelegProxyServiceCallBelegerfassung(context);
				}
				else if (context.ServiceCall == "abaHistorieCreateBelegStammdaten")
				{
					this.HandleBelegProxyServiceCallStammdaten(context);
				}
			}
			catch (System.Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
			}
		}

		private void HandleBelegProxyServiceCallStammdaten(Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall context)
		{
			try
			{
				var namedParameters = context.NamedParameters;

				var subAction = namedParameters.TryGetItem("SubAction");
				// Without SubAction the call returns quietly and no document is created.
				if (subAction == null)
					return;

				BusinessLogic.BelegBuilder belegBuilder = new BusinessLogic.BelegBuilder(context.Mandant);

				// Each value is pulled by name out of the single SubAction value rather than from
				// separate named parameters.
				string kz = Renlarex.Core.Tools.ConversionHelper.ToString(Renlarex.Core.Tools.Expression.GetParameter(subAction.Value, "Kennzeichen"));
				belnetor.Artikelschnellerfassung.abaEnum.HistorieModus modus = (belnetor.Artikelschnellerfassung.abaEnum.HistorieModus)Renlarex.Core.Tools.ConversionHelper.ToInt16(Renlarex.Core.Tools.Expression.GetParameter(subAction.Value, "HistorieModus"));
				int connId = Renlarex.Core.Tools.ConversionHelper.ToInt32(Renlarex.Core.Tools.Expression.GetParameter(subAction.Value, "ConnID"));
				string konto = Renlarex.Core.Tools.ConversionHelper.ToString(Renlarex.Core.Tools.Expression.GetParameter(subAction.Value, "Kto"));
				System.DateTime lieferdatum = Renlarex.Core.Tools.ConversionHelper.ToDateTime(Renlarex.Core.Tools.Expression.GetParameter(subAction.Value, "Liefertermin"));

				Renlarex.OfficeLine.Wawi.Tools.Erfassungsart erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Undefined;

				// A mode other than VK or EK leaves Undefined as the Erfassungsart passed to
				// CreateNewBeleg.
				if (modus == belnetor.Artikelschnellerfassung.abaEnum.HistorieModus.VK)
					erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.VerkaufsBelegVorfaktura;
				else if (modus == belnetor.Artikelschnellerfassung.abaEnum.HistorieModus.EK)
					erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.EinkaufsBelegBestellung;

				// This must run before CreateBeleg, which works on the context.Beleg created here.
				context.CreateNewBeleg(erfassungsart, kz, Integration.DateFunctions.AppDate, Integration.DateFunctions.ManJahr);

				// The application context takes the current clock time, while the document above
				// was created with Integration.DateFunctions.AppDate.
				belegBuilder.CreateBeleg(context.Beleg, kz, konto, lieferdatum, connId, new Renlarex.Shared.RealTimeData.Common.ApplicationContext { ApplicationDate = System.DateTime.Now, IsLegacyClient = true });
			}
			catch (System.Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
			}
		}

		private void HandleBelegProxyServiceCallBelegerfassung(Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall context)
		{
			try
			{
				var namedParameters = context.NamedParameters;

				// The TryGetItem result is used without a null check, so a missing ConnID or
				// Liefertermin throws here; the catch logs it and nothing is filled.
				int connId = Renlarex.Core.Tools.ConversionHelper.ToInt32(namedParameters.TryGetItem("ConnID").Value);
				System.DateTime lieferdatum = Renlarex.Core.Tools.ConversionHelper.ToDateTime(namedParameters.TryGetItem("Liefertermin").Value);

				BusinessLogic.BelegBuilder belegBuilder = new BusinessLogic.BelegBuilder(context.Mandant);
				// Unlike the Stammdaten path, no new document is created; the one already on the
				// context is filled.
				belegBuilder.FillBeleg(context.Beleg, connId, lieferdatum);
			}
			catch (System.Exception ex)
			{
				Integration.Logging.TraceLog.LogException(ex);
			}
		}
	}
}
