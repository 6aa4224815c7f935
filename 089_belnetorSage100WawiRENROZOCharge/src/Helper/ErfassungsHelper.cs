/*
 * Serves data-service "execute" requests for five screens: the analysis feature definition, batch
 * analyses, article analysis features, resource-list positions and production-order positions.
 * Each Execute method picks a branch from request.MethodName, lets the ErfassungsManager change a
 * container built from request.Data, and turns the returned container back into an item. It then
 * adds representation info, optionally focuses the grid row whose UUID the manager passed back,
 * and copies the manager's errors and info messages into the response. The Cancel helpers reload
 * from the store, the Get helpers build items from the data classes, and the selection helpers
 * keep a working copy of the selected feature's ratings and repetitions in step.
 */
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper
{
	/// <summary>
	/// Helper zur Hauptbehandlung der Chargen, wiederverwendet bei MainCharge und MainArtikel.
	/// </summary>
  internal class ErfassungsHelper
  {

    #region ProcessDataServiceExecute (Methoden)

		#region ExecuteAnalysenMerkmale

    /// <summary>
    /// Handles requests for the single analysis feature definition, where only "Create" and
    /// "Cancel" are accepted. The result always goes out with status OK first, and
    /// AppendErrorsToResponse may then set it to Error when the manager reported errors. Any
    /// exception, including the NotImplementedException for unknown method names, is logged and
    /// rethrown unchanged.
    /// </summary>
    public static DataContainer ExecuteAnalysenMerkmaleMethod(ErfassungsManager manager,
			DataServiceExecuteRequest request, ref string fieldNameErrors)
		{
			// Nothing in this method assigns this UUID, so it stays empty and the focus block
			// further down is skipped here.
			string selectedGridFocusedUUID = string.Empty;
			ApplicationStateInfo errors = new ApplicationStateInfo();
			IList<string> infoMessageList = new List<string>();
			bool isDirtyContainer = false;

			AnalysenMerkmaleDataContainer dataContainerReturn = null;
			AnalysenMerkmaleItem analysenMerkmalItemReturn = null;

			try
			{
        switch (request.MethodName)
				{
          case "Create":
					{
						// Create reads nothing from the store. It builds an empty feature for the
						// current mandant, typed as a dynamic field collection, and the Cancel
						// fallback uses the same settings when the feature is not found.
						analysenMerkmalItemReturn = new AnalysenMerkmaleItem(manager.Mandant)
						{
							Mandant = manager.Mandant.Id,
							Type = belnetor.Shared.Data.UserDefinedFieldTypEnum.DynamischeFelderkollektion
						};
						dataContainerReturn = AnalysenMerkmaleDataContainer.ToDataContainer(analysenMerkmalItemReturn);

						// The manager's errors and info messages are read after each branch and
						// copied into locals, so that a single AppendErrorsToResponse call can
						// decide the final status and message.
						if (manager.Errors.Count > 0)
							manager.Errors.CopyTo(errors);
						if (manager.InfoMessageList.Any())
							infoMessageList.AddRange(manager.InfoMessageList);
						break;
					}
          case "Cancel":
					{
						// Only a present field whose value converts to true sets the flag. A
						// missing field or a false value leaves it false, and the flag is handed
						// on as the last argument of SetRepresentationInformation.
						if (request.Data.ContainsField("IsDirty"))
							if (Conversion.ToBoolean(request.Data["IsDirty"]))
								isDirtyContainer = true;

						analysenMerkmalItemReturn = new AnalysenMerkmaleItem(manager.Mandant);
						dataContainerReturn = ExecuteAnalysenMerkmalCancel(manager, request, ref analysenMerkmalItemReturn);
						// The item set through the ref parameter is replaced by one rebuilt from
						// the returned container. Representation info is therefore computed from
						// exactly what will be sent back.
						analysenMerkmalItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

						if (manager.Errors.Count > 0)
							manager.Errors.CopyTo(errors);
						if (manager.InfoMessageList.Any())
							infoMessageList.AddRange(manager.InfoMessageList);
						break;
					}
					default:
					{
						throw new NotImplementedException("Die Methode '" + request.MethodName + "' ist nicht implementiert.");
					}
				}

				// The item stays null only when no branch produced one. In that case no
				// representation info is attached.
				if (analysenMerkmalItemReturn != null)
          RepresentationHelperAnalysenMerkmale.SetRepresentationInformation(dataContainerReturn, analysenMerkmalItemReturn, true, false, isDirtyContainer);

				DataServiceExecuteResponse response;

				if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
				{
					var representationInformationTagsManager = new RepresentationInformationTagsManager(dataContainerReturn);
					// Guid.Parse throws a FormatException when the string is not a GUID. That
					// exception would be logged and rethrown by the catch block.
					representationInformationTagsManager.SetFocusedCellParams.Add(new SetFocusedCellParam() { FocusedFieldname = "Bezeichnung", FocusedUUID = Guid.Parse(selectedGridFocusedUUID), FocusedColumnname = "" });
					representationInformationTagsManager.Build(dataContainerReturn);
				}

				// A null container occurs only for branches that do no work. The client then gets
				// its own request data back.
				if (dataContainerReturn == null)
					response = new DataServiceExecuteResponse(request.Data);
				else
					response = new DataServiceExecuteResponse(dataContainerReturn);

				response.Status = DataActionResultStatus.OK;

				AppendErrorsToResponse(response, errors, infoMessageList);

				return response;
			}
			catch (Exception exc)
			{
				TraceLog.LogException(exc);
				throw;
			}
		}
		#endregion

		#region ExecuteMainChargenAnalysen

    /// <summary>
    /// Handles the batch-analysis screen. The mode switches change nothing. "Cancel" reloads the
    /// batch, and the editing actions delegate to the manager, which may return the UUID of a grid
    /// row to focus through the ref parameter. "Save", "InsertWiederholung" and "DeleteMerkmal"
    /// throw NotSupportedException, and any other name throws NotImplementedException; both are
    /// logged and rethrown.
    /// </summary>
    public static DataContainer ExecuteMainChargenAnalysenMethod(ErfassungsManager manager,
			DataServiceExecuteRequest request, ref string fieldNameErrors)
		{
			string selectedGridFocusedUUID = string.Empty;
			ApplicationStateInfo errors = new ApplicationStateInfo();
			IList<string> infoMessageList = new List<string>();
			bool isDirtyContainer = false;

			ChargenAnalysenMainChargeDataContainer dataContainerReturn = null;
			ChargenAnalysenMainChargeItem mainChargeItemReturn = null;

			try
			{
        switch (request.MethodName)
				{
          // Mode changes leave both locals null. The response therefore echoes request.Data with
          // status OK, and no message is added because no errors or infos were collected.
          case "ModusArtikel":
          case "ModusRessourcenliste":
            {
              break;
            }
          case "Cancel":
					{
						// The dirty flag is taken from the request before the reload, because the
						// reloaded container has its own IsDirty reset to false.
						if (request.Data.ContainsField("IsDirty"))
							if (Conversion.ToBoolean(request.Data["IsDirty"]))
								isDirtyContainer = true;

						mainChargeItemReturn = new ChargenAnalysenMainChargeItem();
						dataContainerReturn = ExecuteChargeCancel(manager, request, ref mainChargeItemReturn);
						mainChargeItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

						if (manager.Errors.Count > 0)
							manager.Errors.CopyTo(errors);
						if (manager.InfoMessageList.Any())
							infoMessageList.AddRange(manager.InfoMessageList);
						break;
					}
					case "Save":
					{
						throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
					}
          case "AnalysenLoeschen":
					{
						// Each editing branch wraps request.Data in a new typed container for the
						// manager. The manager's returned container, not the request, becomes the
						// response.
						dataContainerReturn = manager.DeleteChargeAnalysen(new ChargenAnalysenMainChargeDataContainer(request.Data), ref selectedGridFocusedUUID);

						mainChargeItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

						if (manager.Errors.Count > 0)
							manager.Errors.CopyTo(errors);
						if (manager.InfoMessageList.Any())
							infoMessageList.AddRange(manager.InfoMessageList);
						break;
					}
          case "InsertWiederholung":
					{
						throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
					}
          case "AddMerkmal":
					{
						dataContainerReturn = manager.AddChargeAnalysenMerkmal(new ChargenAnalysenMainChargeDataContainer(request.Data), ref selectedGridFocusedUUID);

						mainChargeItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);
            // The value sent back has the form grid|row UUID|column. A UUID "u1" gives
            // "Analysenmerkmale|u1|MerkmalBezeichnung". Only the AddMerkmal branches in this class
            // write fieldNameErrors.
            if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
            {
              // Speziell die textuelle Eingabe verursacht ein gelb 
              // markiertes Feld (Bearbeitung), das abgeschlossen ist.
              fieldNameErrors = "Analysenmerkmale|" + selectedGridFocusedUUID + "|MerkmalBezeichnung";
            }

            if (manager.Errors.Count > 0)
							manager.Errors.CopyTo(errors);
						if (manager.InfoMessageList.Any())
							infoMessageList.AddRange(manager.InfoMessageList);
						break;
					}
          case "InsertMerkmal":
					{
						dataContainerReturn = manager.InsertChargeAnalysenMerkmal(new ChargenAnalysenMainChargeDataContainer(request.Data), ref selectedGridFocusedUUID);

						mainChargeItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

						if (manager.Errors.Count > 0)
							manager.Errors.CopyTo(errors);
						if (manager.InfoMessageList.Any())
							infoMessageList.AddRange(manager.InfoMessageList);
						break;
					}
          case "DeleteMerkmal":
					{
						throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
					}
          case "AnalysenWertChanged":
					{
						dataContainerReturn = manager.AnalysenWertChangedChargeAnalysen(new ChargenAnalysenMainChargeDataContainer(request.Data), ref selectedGridFocusedUUID);

						mainChargeItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

						if (manager.Errors.Count > 0)
							manager.Errors.CopyTo(errors);
						if (manager.InfoMessageList.Any())
							infoMessageList.AddRange(manager.InfoMessageList);
						break;
					}
          default:
					{
						throw new NotImplementedException("Die Methode '" + request.MethodName + "' ist nicht implementiert.");
					}
				}

				// The fourth argument is false in this method. Only the article method can pass
				// true there, after a rating or repetition was deleted.
				if (mainChargeItemReturn != null)
          RepresentationHelperChargenAnalysen.SetRepresentationInformation(dataContainerReturn, mainChargeItemReturn, true, false, isDirtyContainer);

				DataServiceExecuteResponse response;

				if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
				{
					var representationInformationTagsManager = new RepresentationInformationTagsManager(dataContainerReturn);
					// The focus always targets the MerkmalID column of the Analysenmerkmale grid,
					// whichever editing action supplied the UUID.
					representationInformationTagsManager.SetFocusedCellParams.Add(new SetFocusedCellParam() { FocusedFieldname = "Analysenmerkmale", FocusedUUID = Guid.Parse(selectedGridFocusedUUID), FocusedColumnname = "MerkmalID" });
					representationInformationTagsManager.Build(dataContainerReturn);
				}

				if (dataContainerReturn == null)
				{
					response = new DataServiceExecuteResponse(request.Data);
				}
				else
				{
					response = new DataServiceExecuteResponse(dataContainerReturn);
				}
				response.Status = DataActionResultStatus.OK;

				AppendErrorsToResponse(response, errors, infoMessageList);

				return response;
			}
			catch (Exception exc)
			{
				TraceLog.LogException(exc);
				throw;
			}
		}
		#endregion

    #region ExecuteMainArtikelAnalysenmerkmale

    /// <summary>
    /// Handles the article analysis-feature screen. Besides feature editing, it handles showing
    /// sub-elements and inserting or deleting ratings (Bewertungen) and repetitions
    /// (Wiederholungen). The branch chooses which grid and column get the focus, and whether the
    /// container is marked dirty afterwards. Exceptions are logged and rethrown as in the other
    /// Execute methods.
    /// </summary>
    public static DataContainer ExecuteMainArtikelAnalysenmerkmaleMethod(ErfassungsManager manager,
      DataServiceExecuteRequest request, ref string fieldNameErrors)
    {
      string selectedGridFocusedUUID = string.Empty;
      // Grid and column for the focused cell stay empty unless a rating or repetition branch sets
      // them. They fall back to Analysenmerkmale and MerkmalID just before the focus is built.
      string selectedGridFocusedFieldName = string.Empty;
      string selectedGridFocusedColumnname = string.Empty;
      ApplicationStateInfo errors = new ApplicationStateInfo();
      IList<string> infoMessageList = new List<string>();
      bool isDirtyContainer = false;
      // Set only by the two delete branches, and only when the manager returned a UUID. It is
      // passed as the fourth argument of SetRepresentationInformation.
      bool setDirty = false;

      ArtikelAnalysenMerkmaleMainArtikelDataContainer dataContainerReturn = null;
      ArtikelAnalysenMerkmaleMainArtikelItem mainArtikelItemReturn = null;

      try
      {
        switch (request.MethodName)
        {
          case "ModusArtikel":
          case "ModusRessourcenliste":
          // In this method a third mode, for production orders, is also accepted and does nothing.
          case "ModusFertigungsauftrag":
          {
            break;
          }
          case "Cancel":
          {
            if (request.Data.ContainsField("IsDirty"))
              if (Conversion.ToBoolean(request.Data["IsDirty"]))
                isDirtyContainer = true;

            mainArtikelItemReturn = new ArtikelAnalysenMerkmaleMainArtikelItem();
            dataContainerReturn = ExecuteArtikelCancel(manager, request, ref mainArtikelItemReturn);
            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "Save":
          {
            throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
          }
          case "MerkmaleLoeschen":
          {
            dataContainerReturn = manager.DeleteArtikelAnalysenMerkmale(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "AddMerkmal":
          {
            dataContainerReturn = manager.AddArtikelAnalysenMerkmal(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);
            if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
            {
              // Speziell die textuelle Eingabe verursacht ein gelb 
              // markiertes Feld (Bearbeitung), das abgeschlossen ist.
              fieldNameErrors = "Analysenmerkmale|" + selectedGridFocusedUUID + "|MerkmalBezeichnung";
            }
            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "InsertMerkmal":
          {
            dataContainerReturn = manager.InsertArtikelAnalysenMerkmal(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "DeleteMerkmal":
          {
            throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
          }
          case "UnterelementeAnzeigen":
          {
            // Here the flag is set when IsDirty is present and converts to false, the opposite
            // test from the Cancel branches.
            if (request.Data.ContainsField("IsDirty"))
              if (!Conversion.ToBoolean(request.Data["IsDirty"]))
                isDirtyContainer = true;

            dataContainerReturn = manager.UnterElementeAnzeigen(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);
            // The UUID is cleared right after the manager call, so this action never builds a
            // focused cell, whatever the manager returned.
            selectedGridFocusedUUID = string.Empty;

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "InsertBewertung":
          {
            dataContainerReturn = manager.InsertArtikelAnalysenMerkmalBewertung(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);
            // A returned UUID moves the focus to the Bewertung column of the
            // SelectedMerkmalBewertungen grid instead of the feature grid.
            if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
            {
              selectedGridFocusedColumnname = "Bewertung";
              selectedGridFocusedFieldName = "SelectedMerkmalBewertungen";
            }

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "InsertWiederholung":
          {
            dataContainerReturn = manager.InsertArtikelAnalysenMerkmalWiederholung(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);
            if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
            {
              // Repetitions are focused in the WiederholungsTyp column of the
              // SelectedMerkmalWiederholungen grid.
              selectedGridFocusedColumnname = "WiederholungsTyp";
              selectedGridFocusedFieldName = "SelectedMerkmalWiederholungen";
            }

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "AnalysenWertChanged":
          {
            dataContainerReturn = manager.AnalysenWertChangedArtikelAnalysenMerkmal(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "DeleteBewertung":
          {
            dataContainerReturn = manager.DeleteArtikelAnalysenMerkmalBewertung(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);
            if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
            {
              selectedGridFocusedColumnname = "Bewertung";
              selectedGridFocusedFieldName = "SelectedMerkmalBewertungen";
              // After a rating is deleted, the container is reported as dirty through the fourth
              // representation argument, but only when the manager returned a row UUID.
              setDirty = true;
            }

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "DeleteWiederholung":
          {
            dataContainerReturn = manager.DeleteArtikelAnalysenMerkmalWiederholungen(new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data), ref selectedGridFocusedUUID);
            if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
            {
              selectedGridFocusedColumnname = "WiederholungsTyp";
              selectedGridFocusedFieldName = "SelectedMerkmalWiederholungen";
              setDirty = true;
            }

            mainArtikelItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          default:
          {
            throw new NotImplementedException("Die Methode '" + request.MethodName + "' ist nicht implementiert.");
          }
        }

        if (mainArtikelItemReturn != null)
        {
          RepresentationHelperArtikelAnalysenMerkmale.SetRepresentationInformation(dataContainerReturn, mainArtikelItemReturn, true, setDirty, isDirtyContainer);
        }

        DataServiceExecuteResponse response;

        // Example: after InsertBewertung both names are set and the focus lands on Bewertung in
        // SelectedMerkmalBewertungen. After InsertMerkmal neither is set, so the defaults
        // Analysenmerkmale and MerkmalID below apply.
        if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
        {
          var representationInformationTagsManager = new RepresentationInformationTagsManager(dataContainerReturn);
          if (string.IsNullOrEmpty(selectedGridFocusedFieldName))
          {
            selectedGridFocusedFieldName = "Analysenmerkmale";
          }
          if (string.IsNullOrEmpty(selectedGridFocusedColumnname))
          {
            selectedGridFocusedColumnname = "MerkmalID";
          }
          representationInformationTagsManager.SetFocusedCellParams.Add(new SetFocusedCellParam() { FocusedFieldname = selectedGridFocusedFieldName, FocusedUUID = Guid.Parse(selectedGridFocusedUUID), FocusedColumnname = selectedGridFocusedColumnname });
          representationInformationTagsManager.Build(dataContainerReturn);
        }

        if (dataContainerReturn == null)
        {
          response = new DataServiceExecuteResponse(request.Data);
        }
        else
        {
          response = new DataServiceExecuteResponse(dataContainerReturn);
        }
        response.Status = DataActionResultStatus.OK;

        AppendErrorsToResponse(response, errors, infoMessageList);

        return response;
      }
      catch (Exception exc)
      {
        TraceLog.LogException(exc);
        throw;
      }
    }
    #endregion

    #region ExecuteMainRessourcenPos

    /// <summary>
    /// Handles analysis features on a resource-list position, with the same branch pattern as the
    /// batch method. Features are removed with "MerkmaleLoeschen", and "Save" and "DeleteMerkmal"
    /// are not supported. Cancel reloads the position by BelPosID.
    /// </summary>
    public static DataContainer ExecuteMainRessourcenPosMethod(ErfassungsManager manager,
      DataServiceExecuteRequest request, ref string fieldNameErrors)
    {
      string selectedGridFocusedUUID = string.Empty;
      ApplicationStateInfo errors = new ApplicationStateInfo();
      IList<string> infoMessageList = new List<string>();
      bool isDirtyContainer = false;

      AnalysenMerkmaleMainRessourcenPosDataContainer dataContainerReturn = null;
      AnalysenMerkmaleMainRessourcenPosItem mainRessourcenItemReturn = null;

      try
      {
        switch (request.MethodName)
        {
          case "ModusArtikel":
          case "ModusRessourcenliste":
          case "ModusFertigungsauftrag":
          {
            break;
          }
          case "Cancel":
          {
						if (request.Data.ContainsField("IsDirty"))
							if (Conversion.ToBoolean(request.Data["IsDirty"]))
								isDirtyContainer = true;

						mainRessourcenItemReturn = new AnalysenMerkmaleMainRessourcenPosItem();
            dataContainerReturn = ExecuteRessourceCancel(manager, request, ref mainRessourcenItemReturn);
            mainRessourcenItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "Save":
          {
            throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
          }
          case "MerkmaleLoeschen":
          {
            // A UUID returned here by the manager makes the code below focus that row in the
            // Analysenmerkmale grid.
            dataContainerReturn = manager.DeleteRessourcePosAnalysenMerkmale(new AnalysenMerkmaleMainRessourcenPosDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainRessourcenItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "AddMerkmal":
          {
            dataContainerReturn = manager.AddRessourceAnalysenMerkmal(new AnalysenMerkmaleMainRessourcenPosDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainRessourcenItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);
            if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
            {
              // Speziell die textuelle Eingabe verursacht ein gelb 
              // markiertes Feld (Bearbeitung), das abgeschlossen ist.
              fieldNameErrors = "Analysenmerkmale|" + selectedGridFocusedUUID + "|MerkmalBezeichnung";
            }
            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "InsertMerkmal":
          {
            dataContainerReturn = manager.InsertRessourcenAnalysenMerkmal(new AnalysenMerkmaleMainRessourcenPosDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainRessourcenItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "DeleteMerkmal":
          {
            throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
          }
          case "AnalysenWertChanged":
          {
            dataContainerReturn = manager.AnalysenWertChangedRessourcenPos(new AnalysenMerkmaleMainRessourcenPosDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainRessourcenItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          default:
          {
            throw new NotImplementedException("Die Methode '" + request.MethodName + "' ist nicht implementiert.");
          }
        }

        if (mainRessourcenItemReturn != null)
        {
          // The fourth argument is always false here, because this screen has no branch that marks
          // the container dirty.
          RepresentationHelperPpsRessourcenPosAnalysenMerkmale.SetRepresentationInformation(dataContainerReturn, mainRessourcenItemReturn, true, false, isDirtyContainer);
        }

        DataServiceExecuteResponse response;

        if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
        {
          var representationInformationTagsManager = new RepresentationInformationTagsManager(dataContainerReturn);
          representationInformationTagsManager.SetFocusedCellParams.Add(new SetFocusedCellParam() { FocusedFieldname = "Analysenmerkmale", FocusedUUID = Guid.Parse(selectedGridFocusedUUID), FocusedColumnname = "MerkmalID" });
          representationInformationTagsManager.Build(dataContainerReturn);
        }

        if (dataContainerReturn == null)
        {
          response = new DataServiceExecuteResponse(request.Data);
        }
        else
        {
          response = new DataServiceExecuteResponse(dataContainerReturn);
        }
        response.Status = DataActionResultStatus.OK;

        AppendErrorsToResponse(response, errors, infoMessageList);

        return response;
      }
      catch (Exception exc)
      {
        TraceLog.LogException(exc);
        throw;
      }
    }
    #endregion

    #region ExecuteMainFaBelegPos

    /// <summary>
    /// Handles analysis features on a production-order document position, with the same branch
    /// pattern as the resource method. Cancel reloads by the pair BelID and BelPosID.
    /// </summary>
    public static DataContainer ExecuteMainFaBelegPosPosMethod(ErfassungsManager manager,
      DataServiceExecuteRequest request, ref string fieldNameErrors)
    {
      string selectedGridFocusedUUID = string.Empty;
      ApplicationStateInfo errors = new ApplicationStateInfo();
      IList<string> infoMessageList = new List<string>();
      bool isDirtyContainer = false;

      AnalysenMerkmaleMainFaBelegPositionDataContainer dataContainerReturn = null;
      AnalysenMerkmaleMainFaBelegPositionItem mainFaBelegPositionItemReturn = null;

      try
      {
        switch (request.MethodName)
        {
          case "ModusArtikel":
          case "ModusRessourcenliste":
          case "ModusFertigungsauftrag":
          {
            break;
          }
          case "Cancel":
          {
						if (request.Data.ContainsField("IsDirty"))
							if (Conversion.ToBoolean(request.Data["IsDirty"]))
								isDirtyContainer = true;

						mainFaBelegPositionItemReturn = new AnalysenMerkmaleMainFaBelegPositionItem();
            dataContainerReturn = ExecuteFaBelegCancel(manager, request, ref mainFaBelegPositionItemReturn);
            mainFaBelegPositionItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "Save":
          {
            throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
          }
          case "MerkmaleLoeschen":
          {
            dataContainerReturn = manager.DeleteFaBelegPosAnalysenMerkmale(new AnalysenMerkmaleMainFaBelegPositionDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainFaBelegPositionItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "AddMerkmal":
          {
            // Only the add branch reports the field name, so the client can end its pending text
            // edit on the new row's MerkmalBezeichnung.
            dataContainerReturn = manager.AddFaBelegPosAnalysenMerkmal(new AnalysenMerkmaleMainFaBelegPositionDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainFaBelegPositionItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);
            if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
            {
              // Speziell die textuelle Eingabe verursacht ein gelb 
              // markiertes Feld (Bearbeitung), das abgeschlossen ist.
              fieldNameErrors = "Analysenmerkmale|" + selectedGridFocusedUUID + "|MerkmalBezeichnung";
            }
            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "InsertMerkmal":
          {
            dataContainerReturn = manager.InsertFaBelegPosAnalysenMerkmal(new AnalysenMerkmaleMainFaBelegPositionDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainFaBelegPositionItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          case "DeleteMerkmal":
          {
            throw new NotSupportedException("Die Methode '" + request.MethodName + "' ist nicht unterstützt.");
          }
          case "AnalysenWertChanged":
          {
            dataContainerReturn = manager.AnalysenWertChangedFaBelegPos(new AnalysenMerkmaleMainFaBelegPositionDataContainer(request.Data), ref selectedGridFocusedUUID);

            mainFaBelegPositionItemReturn = dataContainerReturn.FromDataContainer(manager.Mandant);

            if (manager.Errors.Count > 0)
              manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any())
              infoMessageList.AddRange(manager.InfoMessageList);
            break;
          }
          default:
          {
            throw new NotImplementedException("Die Methode '" + request.MethodName + "' ist nicht implementiert.");
          }
        }

        if (mainFaBelegPositionItemReturn != null)
        {
          // The fourth argument is always false, so this screen is never marked dirty by the
          // server here.
          RepresentationHelperPpsFaBelegPosAnalysenMerkmale.SetRepresentationInformation(dataContainerReturn, mainFaBelegPositionItemReturn, true, false, isDirtyContainer);
        }

        DataServiceExecuteResponse response;

        if (!string.IsNullOrEmpty(selectedGridFocusedUUID))
        {
          var representationInformationTagsManager = new RepresentationInformationTagsManager(dataContainerReturn);
          representationInformationTagsManager.SetFocusedCellParams.Add(new SetFocusedCellParam() { FocusedFieldname = "Analysenmerkmale", FocusedUUID = Guid.Parse(selectedGridFocusedUUID), FocusedColumnname = "MerkmalID" });
          representationInformationTagsManager.Build(dataContainerReturn);
        }

        if (dataContainerReturn == null)
        {
          response = new DataServiceExecuteResponse(request.Data);
        }
        else
        {
          response = new DataServiceExecuteResponse(dataContainerReturn);
        }
        response.Status = DataActionResultStatus.OK;

        AppendErrorsToResponse(response, errors, infoMessageList);

        return response;
      }
      catch (Exception exc)
      {
        TraceLog.LogException(exc);
        throw;
      }
    }
    #endregion

    #endregion


    #region Cancel-Methoden

    /// <summary>
    /// Rebuilds the feature definition container from the store, keyed by the MerkmalID field of
    /// the request. The loaded item is also handed back through the ref parameter.
    /// </summary>
    private static AnalysenMerkmaleDataContainer ExecuteAnalysenMerkmalCancel(ErfassungsManager manager, DataServiceExecuteRequest request,
      ref AnalysenMerkmaleItem analysenMerkmalItemReturn)
    {
			int merkmalId = ConversionHelper.ToInt32(request.Data["MerkmalID"]);

      AnalysenMerkmaleItem analysenMerkmalItem = manager.GetAnalysenMerkmalItem(merkmalId);
      // A feature that is not in the store yields the same empty item as Create, so cancelling an
      // unsaved feature returns a blank one instead of failing.
      if (analysenMerkmalItem == null)
        analysenMerkmalItem = new AnalysenMerkmaleItem(manager.Mandant)
        {
          Mandant = manager.Mandant.Id,
          Type = belnetor.Shared.Data.UserDefinedFieldTypEnum.DynamischeFelderkollektion
        };

      AnalysenMerkmaleDataContainer analysenMerkmalDataContainer = AnalysenMerkmaleDataContainer.ToDataContainer(analysenMerkmalItem);
			// Header fields are copied when the rebuilt container has no UUID or a different one.
			// The client then keeps the identity and LastUpdated value it sent. When the UUIDs
			// already match, LastUpdated stays as loaded.
			if (string.IsNullOrWhiteSpace(analysenMerkmalDataContainer.UuidValue) || analysenMerkmalDataContainer.UuidValue != request.Data.UuidValue)
				CopyHeader(request.Data, analysenMerkmalDataContainer);

			analysenMerkmalItemReturn = analysenMerkmalItem;
      return analysenMerkmalDataContainer;
    }

    /// <summary>
    /// Reloads the batch-analysis screen for the batch identified by the request's Artikelnummer,
    /// Charge and AuspraegungID fields. It fills a fresh container from the reloaded item.
    /// </summary>
    private static ChargenAnalysenMainChargeDataContainer ExecuteChargeCancel(ErfassungsManager manager, DataServiceExecuteRequest request,
      ref ChargenAnalysenMainChargeItem mainChargeItemReturn)
    {
			var artikelnummer = ConversionHelper.ToString(request.Data["Artikelnummer"]);
			var charge = ConversionHelper.ToString(request.Data["Charge"]);
      int auspraegungId = ConversionHelper.ToInt32(request.Data["AuspraegungID"]);

      ChargenAnalysenMainChargeItem mainItem = manager.GetChargenAnalysenMainChargeItem(artikelnummer, charge, auspraegungId); ;

      ChargenAnalysenMainChargeDataContainer mainDataContainer = new ChargenAnalysenMainChargeDataContainer();
      mainDataContainer.FillDataContainer(manager.Mandant, mainItem);
      if (string.IsNullOrWhiteSpace(mainDataContainer.UuidValue) || mainDataContainer.UuidValue != request.Data.UuidValue)
        CopyHeader(request.Data, mainDataContainer);

      // Cancel discards pending edits, so a reloaded container that reports itself dirty is reset
      // to false. Nothing is done when the field is missing or already false.
      if (mainDataContainer.ContainsField("IsDirty"))
				if (mainDataContainer.GetValue<bool>("IsDirty"))
					mainDataContainer["IsDirty"] = false;

			mainChargeItemReturn = mainItem;
      return mainDataContainer;
    }

    /// <summary>
    /// Same reload scheme as the batch cancel, keyed only by article number and variant id. Via the
    /// manager it fills the feature list together with the selected feature's working lists.
    /// </summary>
    private static ArtikelAnalysenMerkmaleMainArtikelDataContainer ExecuteArtikelCancel(ErfassungsManager manager, DataServiceExecuteRequest request,
      ref ArtikelAnalysenMerkmaleMainArtikelItem mainArtikelItemReturn)
    {
			var artikelnummer = ConversionHelper.ToString(request.Data["Artikelnummer"]);
			int auspraegungId = ConversionHelper.ToInt32(request.Data["AuspraegungID"]);
      ArtikelAnalysenMerkmaleMainArtikelItem mainItem = manager.GetArtikelAnalysenMerkmaleMainArtikelItem(artikelnummer, auspraegungId);

      ArtikelAnalysenMerkmaleMainArtikelDataContainer mainDataContainer = new ArtikelAnalysenMerkmaleMainArtikelDataContainer();
      mainDataContainer.FillDataContainer(manager.Mandant, mainItem);
      if (string.IsNullOrWhiteSpace(mainDataContainer.UuidValue) || mainDataContainer.UuidValue != request.Data.UuidValue)
        CopyHeader(request.Data, mainDataContainer);

			if (mainDataContainer.ContainsField("IsDirty"))
				if (mainDataContainer.GetValue<bool>("IsDirty"))
					mainDataContainer["IsDirty"] = false;

			mainArtikelItemReturn = mainItem;
      return mainDataContainer;
    }

    /// <summary>
    /// Reloads a resource-list position by BelPosID and applies the same header copy and IsDirty
    /// reset as the other cancel helpers.
    /// </summary>
    private static AnalysenMerkmaleMainRessourcenPosDataContainer ExecuteRessourceCancel(ErfassungsManager manager, DataServiceExecuteRequest request,
      ref AnalysenMerkmaleMainRessourcenPosItem mainRessourceItemReturn)
    {
			int belPosId = ConversionHelper.ToInt32(request.Data["BelPosID"]);
      AnalysenMerkmaleMainRessourcenPosItem mainItem = manager.GetAnalysenMerkmaleMainRessourceItem(belPosId);

      AnalysenMerkmaleMainRessourcenPosDataContainer mainDataContainer = new AnalysenMerkmaleMainRessourcenPosDataContainer();
      mainDataContainer.FillDataContainer(manager.Mandant, mainItem);
      if (string.IsNullOrWhiteSpace(mainDataContainer.UuidValue) || mainDataContainer.UuidValue != request.Data.UuidValue)
        CopyHeader(request.Data, mainDataContainer);

			if (mainDataContainer.ContainsField("IsDirty"))
				if (mainDataContainer.GetValue<bool>("IsDirty"))
					mainDataContainer["IsDirty"] = false;

			mainRessourceItemReturn = mainItem;
      return mainDataContainer;
    }

    /// <summary>
    /// Reloads a production-order position by the pair BelID and BelPosID, with the same header and
    /// dirty handling.
    /// </summary>
    private static AnalysenMerkmaleMainFaBelegPositionDataContainer ExecuteFaBelegCancel(ErfassungsManager manager, DataServiceExecuteRequest request,
      ref AnalysenMerkmaleMainFaBelegPositionItem mainFaBelegPositionItemReturn)
    {
			int belId = ConversionHelper.ToInt32(request.Data["BelID"]);
			int belPosId = ConversionHelper.ToInt32(request.Data["BelPosID"]);
			AnalysenMerkmaleMainFaBelegPositionItem mainItem = manager.GetAnalysenMerkmaleMainFaBelegPositionItem(belId, belPosId);

      AnalysenMerkmaleMainFaBelegPositionDataContainer mainDataContainer = new AnalysenMerkmaleMainFaBelegPositionDataContainer();
      mainDataContainer.FillDataContainer(manager.Mandant, mainItem);
      if (string.IsNullOrWhiteSpace(mainDataContainer.UuidValue) || mainDataContainer.UuidValue != request.Data.UuidValue)
        CopyHeader(request.Data, mainDataContainer);

			if (mainDataContainer.ContainsField("IsDirty"))
				if (mainDataContainer.GetValue<bool>("IsDirty"))
					mainDataContainer["IsDirty"] = false;

			mainFaBelegPositionItemReturn = mainItem;
      return mainDataContainer;
    }

    #endregion



    #region Get-Methoden

    /// <summary>
    /// Builds the article item from the variant-text record and then adds its analysis features.
    /// When no variant-text record exists, an empty item is returned at once and no features are
    /// read.
    /// </summary>
    internal static ArtikelAnalysenMerkmaleMainArtikelItem GetArtikelAnalysenMerkmaleMainArtikelItem(Mandant man, string artikelnummer, int auspraegungId)
    {
      var analysenItem = new ArtikelAnalysenMerkmaleMainArtikelItem();

      ArtikelVariantenTexteItem artVariantenTexteItem =
				ArtikelVariantenTexteData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikelnummer, auspraegungId);
      if (artVariantenTexteItem == null)
        return analysenItem;

      analysenItem.Mandant = artVariantenTexteItem.Mandant;
      analysenItem.Artikelnummer = artVariantenTexteItem.Artikelnummer;
      analysenItem.AuspraegungID = artVariantenTexteItem.AuspraegungID;
      analysenItem.Bezeichnung1 = artVariantenTexteItem.ArtikelBezeichnung1;
      analysenItem.Bezeichnung2 = artVariantenTexteItem.ArtikelBezeichnung2;
      // Without a stored value, Chargenpflicht keeps whatever value the new item starts with.
      if (artVariantenTexteItem.ArtikelChargenpflicht.HasValue)
        analysenItem.Chargenpflicht = artVariantenTexteItem.ArtikelChargenpflicht.Value;
      analysenItem.Matchcode = artVariantenTexteItem.ArtikelMatchcode;
      analysenItem.Artikelgruppe = artVariantenTexteItem.Artikelgruppe;
      analysenItem.Variante = artVariantenTexteItem.ArtikelVariante;
      analysenItem.ArtikelVariantenText = artVariantenTexteItem.ArtikelVariantenText;
      analysenItem.ArtikelVariantenTextWithTitles = artVariantenTexteItem.ArtikelVariantenTextWithTitles;
      analysenItem.abaArtikelAuspraegungID = artVariantenTexteItem.abaArtikelAuspraegungID;
      analysenItem.OlArtikelAuspraegungID = artVariantenTexteItem.OlArtikelAuspraegungID;

      // The features come back with their last argument set to true. A null result leaves the
      // feature list empty and skips the selection step.
      IList<ArtikelAnalysenMerkmaleItem> artikelAnalysenMerkmale = ArtikelAnalysenMerkmaleData.Get(man, artikelnummer, auspraegungId, true);
      if (artikelAnalysenMerkmale != null)
      {
        // Sorted by feature group, then by the article-level display index, then by the feature's
        // own display index. Entries without an AnalysenMerkmal have a null group and sort first.
        artikelAnalysenMerkmale = artikelAnalysenMerkmale
          .OrderBy(p => p.AnalysenMerkmal?.MerkmalGruppe)
          .ThenBy(p => p.AnzeigeIndex)
          .ThenBy(p => p.AnalysenMerkmal?.AnzeigeIndex)
          .ToList();

        analysenItem.ArtikelAnalysenMerkmale.AddRange(artikelAnalysenMerkmale);

        // Only a feature whose bag marks it selected and not deleted fills the working lists. With
        // no such feature, both working lists stay as the new item created them.
        var selected = GetSelectedMerkmalItem(analysenItem);
        if (selected != null)
        {
          int selectedId = selected.MerkmalID;
          SetSelectedMerkmalBewertungen(analysenItem, selectedId);
          SetSelectedMerkmalWiederholungen(analysenItem, selectedId);
        }
      }

      return analysenItem;
    }

    /// <summary>
    /// Builds the batch item from the batch record, adds descriptive article data when a
    /// variant-text record exists, and attaches the batch's analyses. When the batch is not found,
    /// an empty item is returned and nothing else is read.
    /// </summary>
    internal static ChargenAnalysenMainChargeItem GetChargenAnalysenMainChargeItem(Mandant man, string artikelnummer, string charge, int auspraegungId)
    {
      var mainItem = new ChargenAnalysenMainChargeItem();

      belnetor.RENROZO.Chargen.ChargeItem chargeItem =
				belnetor.RENROZO.Chargen.ChargeData.Get(man.MainDevice.RealConnection(), man.Id, artikelnummer, auspraegungId, charge, man.MainDevice.RealTransaction());

      if (chargeItem == null)
        return mainItem;

      ArtikelVariantenTexteItem artVariantenTexteItem =
				ArtikelVariantenTexteData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikelnummer, auspraegungId);

      mainItem.Mandant = chargeItem.Mandant;
      mainItem.Artikelnummer = chargeItem.Artikel;
      mainItem.Charge = chargeItem.Charge;
      mainItem.AuspraegungID = chargeItem.AuspraegungId;
      // Starts at 0 so that a missing variant-text record or missing flag still leaves a defined
      // value.
      mainItem.Chargenpflicht = 0;
      // An empty expiry date becomes the default value of its type instead of staying null.
      mainItem.Verfallsdatum = chargeItem.Verfallsdatum.GetValueOrDefault();
      if (artVariantenTexteItem != null)
      {
        mainItem.Bezeichnung1 = artVariantenTexteItem.ArtikelBezeichnung1;
        mainItem.Bezeichnung2 = artVariantenTexteItem.ArtikelBezeichnung2;
        if (artVariantenTexteItem.ArtikelChargenpflicht.HasValue)
          mainItem.Chargenpflicht = artVariantenTexteItem.ArtikelChargenpflicht.Value;
        mainItem.Matchcode = artVariantenTexteItem.ArtikelMatchcode;
        mainItem.Artikelgruppe = artVariantenTexteItem.Artikelgruppe;
        mainItem.Variante = artVariantenTexteItem.ArtikelVariante;
        mainItem.ArtikelVariantenText = artVariantenTexteItem.ArtikelVariantenText;
        mainItem.ArtikelVariantenTextWithTitles = artVariantenTexteItem.ArtikelVariantenTextWithTitles;
      }

      // Composite key of article, variant and batch, joined by "::". For example "A100", variant 3
      // and batch "CH7" give "A100::3::CH7".
      mainItem.abaArtikelCharge = string.Format("{0}::{1}::{2}", mainItem.Artikelnummer, mainItem.AuspraegungID, mainItem.Charge);

      IList<ChargenAnalysenItem> chargenAnalysen = ReadChargenAnalysen(man, mainItem.Artikelnummer, mainItem.AuspraegungID, mainItem.Charge);
      chargenAnalysen.ForEach(ca => mainItem.Analysen.Add(ca));

      return mainItem;
    }

    internal static IList<ArtikelAnalysenMerkmaleBewertungItem> ReadBewertungen(Mandant man, string artikelnummer, int auspraegungId, int merkmalId)
    {
      IList<ArtikelAnalysenMerkmaleBewertungItem> analysenBewertungen =
       ArtikelAnalysenMerkmaleBewertungenData.Get(man, artikelnummer, auspraegungId, merkmalId);

      return analysenBewertungen;
    }

    /// <summary>
    /// Reads every analysis row of one batch and enriches each row with its feature definition and
    /// repetition number. The result comes back in a fixed display order. With no rows, an empty
    /// list is returned.
    /// </summary>
    internal static IList<ChargenAnalysenItem> ReadChargenAnalysen(Mandant man, string artikelnummer, int auspraegungId, string charge)
    {
      IList<ChargenAnalysenItem> chargenAnalysen = new List<ChargenAnalysenItem>();

      var analysenDaten = belnetor.RENROZO.Chargen.ChargeAnalyseData.GetList(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikelnummer, auspraegungId, charge).ToList();

      // This first ordering decides ties in the final sort below: LINQ OrderBy is stable, so rows
      // with equal reference, group and repetition id keep their Datum and AnalysenID order.
      analysenDaten = analysenDaten.OrderBy(p => p.AnalysenReferenz)
                                   .ThenBy(p => p.MerkmalGruppe)
                                   .ThenBy(p => p.Datum)
                                   .ThenBy(p => p.AnalysenID)
                                   .ToList();

      var analysenReturn = new List<belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeAnalysenItem>();
      analysenDaten.ForEach(p => analysenReturn.Add(new belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeAnalysenItem(man, p)));
      analysenReturn.ForEach(p =>
      {
        // The feature definition is read separately for every row, once per analysis row.
        // FillValues is then called with false after the definition is set.
        p.AnalysenMerkmal = new AnalysenMerkmaleItem(man,
          belnetor.RENROZO.Chargen.AnalyseMerkmalData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, p.MerkmalID));
        p.FillValues(false);
      });

      analysenReturn.ForEach(p =>
      {
        var caReturn = new ChargenAnalysenItem(man, p);

        // A null repetition id is treated as 0, so only rows with a positive id trigger the extra
        // lookup of the repetition number.
        if (caReturn.WiederholungsId.GetValueOrDefault() > 0)
          caReturn.WiederholungsNummer = ChargenAnalysenData.GetWiederholungsNummer(man, p.Artikelnummer, p.AuspraegungID, p.Charge, p.WiederholungsID.GetValueOrDefault());

        chargenAnalysen.Add(caReturn);
      });

      // The final order groups analyses by reference, then by the group of the attached feature,
      // then by repetition id, with null ids counted as 0.
      chargenAnalysen = chargenAnalysen.OrderBy(p => p.AnalysenReferenz)
                                       .ThenBy(p => p.AnalysenMerkmal?.MerkmalGruppe)
                                       .ThenBy(p => p.WiederholungsId.GetValueOrDefault())
                                       .ToList();
      return chargenAnalysen;
    }

    /// <summary>
    /// Returns the position item with its analysis features appended. When the position is not
    /// found, a new empty item is returned and no features are read.
    /// </summary>
    internal static AnalysenMerkmaleMainRessourcenPosItem GetAnalysenMerkmaleMainRessourceItem(Mandant man, int belPosId)
    {
      var mainRessourceItem = PpsRessourcenData.Get(man, belPosId);

      if (mainRessourceItem == null)
      { return new AnalysenMerkmaleMainRessourcenPosItem(); }

      var analysenMerkmaleRessourceItems = PpsRessourcenPosAnalysenMerkmaleData.GetByRessPos(man, belPosId);
      if (analysenMerkmaleRessourceItems != null)
      {
        mainRessourceItem.AnalysenMerkmale.AddRange(analysenMerkmaleRessourceItems);
      }

      return mainRessourceItem;
    }

    /// <summary>
    /// Same as the resource lookup, but the position is identified by document id and position id
    /// together.
    /// </summary>
    internal static AnalysenMerkmaleMainFaBelegPositionItem GetAnalysenMerkmaleMainFaBelegPositionItem(Mandant man, int belId, int belPosId)
    {
      var mainFaBelegPositionItem = PpsFaBelegeData.Get(man, belId, belPosId);

      if (mainFaBelegPositionItem == null)
      { return new AnalysenMerkmaleMainFaBelegPositionItem(); }

      var analysenMerkmaleFaBelegPositionItems = PpsFaBelegePositionenAnalysenMerkmaleData.GetByFaPos(man, belId, belPosId);
      if (analysenMerkmaleFaBelegPositionItems != null)
      {
        mainFaBelegPositionItem.AnalysenMerkmale.AddRange(analysenMerkmaleFaBelegPositionItems);
      }

      return mainFaBelegPositionItem;
    }

    internal static AnalysenMerkmaleItem GetAnalysenMerkmalItem(Mandant man, int merkmalId)
    {
      return AnalysenMerkmaleData.Get(man, merkmalId);
    }

    internal static ArtikelAnalysenMerkmaleItem GetArtikelAnalysenMerkmaleItem(Mandant man, string artikelnummer, int auspraegungId, int merkmalId, bool deep)
    {
      return ArtikelAnalysenMerkmaleData.Get(man, artikelnummer, auspraegungId, merkmalId, deep);
    }

    internal static IList<string> GetAnalysenMerkmaleDataReference(Mandant man, AnalysenMerkmaleItem item, string separator)
    {
      return AnalysenMerkmaleData.GetAnalysenMerkmaleDataReference(man, item, separator);
    }

    #endregion


    #region Set-Methoden

    /// <summary>
    /// Returns the first feature whose bag has IsSelected set and is not marked deleted. A missing
    /// IsSelected tag counts as not selected, a missing IsDeleted tag counts as not deleted, and
    /// null comes back when nothing matches.
    /// </summary>
    internal static ArtikelAnalysenMerkmaleItem GetSelectedMerkmalItem(ArtikelAnalysenMerkmaleMainArtikelItem boMainArtikelItem)
    {
      ArtikelAnalysenMerkmaleItem analysenMerkmalItem = boMainArtikelItem.ArtikelAnalysenMerkmale
        .FirstOrDefault(p => (p.Bag.ExistParameter("IsSelected") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]))
            && (!p.Bag.ExistParameter("IsDeleted") || !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])));

      return analysenMerkmalItem;
    }

    /// <summary>
    /// Keeps SelectedMerkmalBewertungen as a working copy of the ratings of the feature with id
    /// merkmalIdSelected. Rows of a previously selected feature are first written back into that
    /// feature as clones. The selected feature's ratings are then cloned into the working list and
    /// sorted. Throws OfficeLineException 25020 when the previous or the new feature is not in the
    /// list.
    /// </summary>
    internal static void SetSelectedMerkmalBewertungen(ArtikelAnalysenMerkmaleMainArtikelItem boMainArtikelItem, int merkmalIdSelected)
    {
      try
      {
        // This query is lazy and is evaluated only by the Any check right below.
        var bewertungenItems = boMainArtikelItem.ArtikelAnalysenMerkmale.Where(p => p.MerkmalID == merkmalIdSelected)
            .SelectMany(p => p.Bewertungen);

        // Prüfen, ob etwas zu ändern ist.
        if (!boMainArtikelItem.SelectedMerkmalBewertungen.Any() && !bewertungenItems.Any())
          return;

        // Altes Merkmal updaten, damit die temp. Änderungen nicht verloren gehen.
        int merkmalIdOld = ConversionHelper.ToInt32(GetSelectedMerkmalItem(boMainArtikelItem)?.MerkmalID);
        // The code treats 0 as "nothing selected before". The selection flags move only in
        // whichever of the two Set methods runs first and gets past the empty check; when
        // SetSelectedMerkmalWiederholungen follows for the same id, it already finds the new
        // feature selected and skips this block.
        if (merkmalIdOld != merkmalIdSelected)
        {
          // Aktuell selektierter Datensatz auf nicht-selektiert setzen.
          if (merkmalIdOld != 0 && merkmalIdOld != merkmalIdSelected)
            boMainArtikelItem.ArtikelAnalysenMerkmale
              .Where(p => p.Bag.ExistParameter("IsSelected") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]))
              .ToList()
              .ForEach(b => b.Bag.ShortValues["IsSelected"] = (short)0);

          // Neuen Datensatz auf selektiert setzen.
          var selected = boMainArtikelItem.ArtikelAnalysenMerkmale
            .FirstOrDefault(p => p.MerkmalID == merkmalIdSelected
                              && (!p.Bag.ExistParameter("IsDeleted") || !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])));

          // Deleted features are never selected, so a deleted target leaves no feature marked.
          if (selected != null)
            selected.Bag.ShortValues["IsSelected"] = (short)1;
        }

        // Working rows that carry a different MerkmalID still belong to the old feature. Only the
        // id of the first such row is used, and all working rows are written to that feature.
        if (boMainArtikelItem.SelectedMerkmalBewertungen.Any(p => p.MerkmalID != merkmalIdSelected))
        {
          int? idOld = boMainArtikelItem.SelectedMerkmalBewertungen
              .FirstOrDefault(p => p.MerkmalID != merkmalIdSelected)?.MerkmalID;

          if (idOld.HasValue)
          {
            var merkmaleItemOld = boMainArtikelItem.ArtikelAnalysenMerkmale
                .FirstOrDefault(p => p.MerkmalID == idOld.Value);

            if (merkmaleItemOld == null)
              throw new OfficeLineException(25020, string.Format("Vorige selektierte Merkmal-Position (ID='{0}') nicht vorhanden.",
                idOld));

            // The old feature's ratings are replaced, not merged, so rows deleted in the working
            // copy disappear from the feature too.
            merkmaleItemOld.Bewertungen.Clear();

            boMainArtikelItem.SelectedMerkmalBewertungen.ForEach(p =>
            {
              ArtikelAnalysenMerkmaleBewertungItem cloneDeepNew = p.Clone();
              string[] excludeKeys = { "$uuid", "IsDeleted",
                                     "IsDirty", "IsSelected", "IsTemporarySaved" };
              // The bag tags of the source are carried over to the clone except the listed keys.
              // The clone then gets a new $uuid, so every copy step produces new row identities
              // and the selection or deletion state of the working row does not travel with it.
              belnetor.Sage100.RealTimeData.Helper.DataServiceHelper.CopyDataServiceTags(p.Bag, cloneDeepNew.Bag, excludeKeys);
              cloneDeepNew.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
              merkmaleItemOld.Bewertungen.Add(cloneDeepNew);
            });
          }
        }

        // Cleared before the lookup below, so the working list is empty if that lookup throws.
        boMainArtikelItem.SelectedMerkmalBewertungen.Clear();

        var merkmaleItem = boMainArtikelItem.ArtikelAnalysenMerkmale
                .FirstOrDefault(p => p.MerkmalID == merkmalIdSelected);

        // Unlike the selection step, this lookup ignores IsDeleted, so a deleted feature can still
        // supply the working ratings.
        if (merkmaleItem == null)
          throw new OfficeLineException(25020, string.Format("Selektierte Merkmal-Position (ID='{0}') nicht vorhanden.",
            merkmalIdSelected));

        if (merkmaleItem.Bewertungen.Any())
        {
          merkmaleItem.Bewertungen.ForEach(p =>
          {
            ArtikelAnalysenMerkmaleBewertungItem cloneDeepNew = p.Clone();
            string[] excludeKeys = { "$uuid", "IsDeleted",
                                     "IsDirty", "IsSelected", "IsTemporarySaved" };
            belnetor.Sage100.RealTimeData.Helper.DataServiceHelper.CopyDataServiceTags(p.Bag, cloneDeepNew.Bag, excludeKeys);
            cloneDeepNew.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
            boMainArtikelItem.SelectedMerkmalBewertungen.Add(cloneDeepNew);
          });
        }
        // Sorting happens only here. Ratings written back to a feature keep the order of the
        // working list.
        SortiereBewertungen(boMainArtikelItem);
      }
      catch (Exception exc)
      {
        TraceLog.LogException(exc);
        throw;
      }
    }

    /// <summary>
    /// Same write-back, swap and clone scheme as for ratings, applied to
    /// SelectedMerkmalWiederholungen and each feature's Wiederholungen. Repetitions are not sorted
    /// afterwards.
    /// </summary>
    internal static void SetSelectedMerkmalWiederholungen(ArtikelAnalysenMerkmaleMainArtikelItem boMainArtikelItem, int merkmalIdSelected)
    {
      try
      {
        var wiederholungenItems = boMainArtikelItem.ArtikelAnalysenMerkmale.Where(p => p.MerkmalID == merkmalIdSelected)
            .SelectMany(p => p.Wiederholungen);

        // Prüfen, ob etwas zu ändern ist.
        if (!boMainArtikelItem.SelectedMerkmalWiederholungen.Any() &&
           !wiederholungenItems.Any())
          return;

        // Altes Merkmal updaten, damit die temp. Änderungen nicht verloren gehen.
        int merkmalIdOld = ConversionHelper.ToInt32(GetSelectedMerkmalItem(boMainArtikelItem)?.MerkmalID);
        if (merkmalIdOld != merkmalIdSelected)
        {
          // Aktuell selektierter Datensatz auf nicht-selektiert setzen.
          if (merkmalIdOld != 0 && merkmalIdOld != merkmalIdSelected)
            boMainArtikelItem.ArtikelAnalysenMerkmale
              .Where(p => p.Bag.ExistParameter("IsSelected") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]))
              .ToList()
              .ForEach(b => b.Bag.ShortValues["IsSelected"] = (short)0);

          // Neuen Datensatz auf selektiert setzen.
          var selected = boMainArtikelItem.ArtikelAnalysenMerkmale
            .FirstOrDefault(p => p.MerkmalID == merkmalIdSelected
                              && (!p.Bag.ExistParameter("IsDeleted") || !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])));

          if (selected != null)
            selected.Bag.ShortValues["IsSelected"] = (short)1;
        }

        // Repetitions that still carry another feature's id are moved back to that feature before
        // the working list is refilled.
        if (boMainArtikelItem.SelectedMerkmalWiederholungen.Any(p => p.MerkmalID != merkmalIdSelected))
        {
          int? idOld = boMainArtikelItem.SelectedMerkmalWiederholungen
              .FirstOrDefault(p => p.MerkmalID != merkmalIdSelected)?.MerkmalID;

          if (idOld.HasValue)
          {
            var merkmaleItemOld = boMainArtikelItem.ArtikelAnalysenMerkmale
                .FirstOrDefault(p => p.MerkmalID == idOld.Value);

            if (merkmaleItemOld == null)
              throw new OfficeLineException(25020, string.Format("Vorige selektierte Merkmal-Position (ID='{0}') nicht vorhanden.",
                idOld));

            merkmaleItemOld.Wiederholungen.Clear();

            boMainArtikelItem.SelectedMerkmalWiederholungen.ForEach(p =>
            {
              ArtikelAnalysenMerkmaleWiederholungItem cloneDeepNew = p.Clone();
              string[] excludeKeys = { "$uuid", "IsDeleted",
                                     "IsDirty", "IsSelected", "IsTemporarySaved" };
              belnetor.Sage100.RealTimeData.Helper.DataServiceHelper.CopyDataServiceTags(p.Bag, cloneDeepNew.Bag, excludeKeys);
              cloneDeepNew.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
              merkmaleItemOld.Wiederholungen.Add(cloneDeepNew);
            });
          }
        }

        boMainArtikelItem.SelectedMerkmalWiederholungen.Clear();

        var merkmaleItem = boMainArtikelItem.ArtikelAnalysenMerkmale
                .FirstOrDefault(p => p.MerkmalID == merkmalIdSelected);

        // Throws the same error code 25020 when the selected feature is not in the list.
        if (merkmaleItem == null)
          throw new OfficeLineException(25020, string.Format("Selektierte Merkmal-Position (ID='{0}') nicht vorhanden.",
            merkmalIdSelected));

        if (merkmaleItem.Wiederholungen.Any())
        {
          merkmaleItem.Wiederholungen.ForEach(p =>
          {
            ArtikelAnalysenMerkmaleWiederholungItem cloneDeepNew = p.Clone();
            string[] excludeKeys = { "$uuid", "IsDeleted",
                                     "IsDirty", "IsSelected", "IsTemporarySaved" };
            belnetor.Sage100.RealTimeData.Helper.DataServiceHelper.CopyDataServiceTags(p.Bag, cloneDeepNew.Bag, excludeKeys);
            cloneDeepNew.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
            boMainArtikelItem.SelectedMerkmalWiederholungen.Add(cloneDeepNew);
          });
        }
      }
      catch (Exception exc)
      {
        TraceLog.LogException(exc);
        throw;
      }
    }

    /// <summary>
    /// Writes the rating working copy back into the selected feature. Nothing happens when no
    /// feature is selected, when the list is null, or when any working row belongs to another
    /// feature. An empty working list passes these checks and clears the feature's ratings.
    /// </summary>
    internal static void CopyFromSelectedBewertungen(ArtikelAnalysenMerkmaleMainArtikelItem boMainArtikelItem)
    {
      ArtikelAnalysenMerkmaleItem merkmaleItem = GetSelectedMerkmalItem(boMainArtikelItem);

      if (merkmaleItem == null)
        return;

      if (boMainArtikelItem.SelectedMerkmalBewertungen == null)
        return;

      if (boMainArtikelItem.SelectedMerkmalBewertungen.Any(p => p.MerkmalID != merkmaleItem.MerkmalID))
        return;

      // Replacing instead of merging makes deletions in the working copy take effect on the
      // feature.
      merkmaleItem.Bewertungen.Clear();
      boMainArtikelItem.SelectedMerkmalBewertungen.ForEach(p =>
      {
        ArtikelAnalysenMerkmaleBewertungItem cloneDeepNew = p.Clone();
        string[] excludeKeys = { "$uuid", "IsDeleted",
                                    "IsDirty", "IsSelected", "IsTemporarySaved" };
        belnetor.Sage100.RealTimeData.Helper.DataServiceHelper.CopyDataServiceTags(p.Bag, cloneDeepNew.Bag, excludeKeys);
        cloneDeepNew.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();

        merkmaleItem.Bewertungen.Add(cloneDeepNew);
      });
    }

    /// <summary>
    /// Writes the repetition working copy back into the selected feature, with the same checks as
    /// for ratings. An empty working list also clears the feature's repetitions.
    /// </summary>
    internal static void CopyFromSelectedWiederholungen(ArtikelAnalysenMerkmaleMainArtikelItem boMainArtikelItem)
    {
      ArtikelAnalysenMerkmaleItem merkmaleItem = GetSelectedMerkmalItem(boMainArtikelItem);

      if (merkmaleItem == null)
        return;

      if (boMainArtikelItem.SelectedMerkmalWiederholungen == null)
        return;

      if (boMainArtikelItem.SelectedMerkmalWiederholungen.Any(p => p.MerkmalID != merkmaleItem.MerkmalID))
        return;

      merkmaleItem.Wiederholungen.Clear();
      boMainArtikelItem.SelectedMerkmalWiederholungen.ForEach(p =>
      {
        ArtikelAnalysenMerkmaleWiederholungItem cloneDeepNew = p.Clone();
        string[] excludeKeys = { "$uuid", "IsDeleted",
                                    "IsDirty", "IsSelected", "IsTemporarySaved" };
        belnetor.Sage100.RealTimeData.Helper.DataServiceHelper.CopyDataServiceTags(p.Bag, cloneDeepNew.Bag, excludeKeys);
        cloneDeepNew.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();

        merkmaleItem.Wiederholungen.Add(cloneDeepNew);
      });
    }

    /// <summary>
    /// Orders the rating working list by the value field that matches the feature type of its first
    /// row: Datum by WertDate, TextEingabe by WertText, and any other or missing type by WertNum.
    /// An empty list is left as it is.
    /// </summary>
    private static void SortiereBewertungen(ArtikelAnalysenMerkmaleMainArtikelItem boMainArtikelItem)
    {
      try
      {
        if (!boMainArtikelItem.SelectedMerkmalBewertungen.Any())
          return;

        List<ArtikelAnalysenMerkmaleBewertungItem> newBewertungsItems;

        // The first row decides the key for the whole list, because all working rows are expected
        // to belong to one feature.
        switch (boMainArtikelItem.SelectedMerkmalBewertungen.FirstOrDefault()?.AnalysenMerkmal?.Type)
        {
          case belnetor.Shared.Data.UserDefinedFieldTypEnum.Datum:
          {
            newBewertungsItems = boMainArtikelItem.SelectedMerkmalBewertungen
              .OrderBy(p => p.WertDate)
              .ToList();

            break;
          }
          case belnetor.Shared.Data.UserDefinedFieldTypEnum.TextEingabe:
          {
            newBewertungsItems = boMainArtikelItem.SelectedMerkmalBewertungen
              .OrderBy(p => p.WertText)
              .ToList();

            break;
          }
          default:
          {
            newBewertungsItems = boMainArtikelItem.SelectedMerkmalBewertungen
              .OrderBy(p => p.WertNum)
              .ToList();

            break;
          }
        }

        // The sorted rows were materialized with ToList before this Clear, so clearing does not
        // empty their source. The list instance itself is kept and refilled in place.
        boMainArtikelItem.SelectedMerkmalBewertungen.Clear();
        boMainArtikelItem.SelectedMerkmalBewertungen.AddRange(newBewertungsItems);

      }
      catch (Exception exc)
      {
        TraceLog.LogException(exc);
        throw;
      }
    }

    #endregion


    #region Copy-Methods

    /// <summary>
    /// Copies only the identity UUID and the LastUpdated value from source to target. All other
    /// fields of the target stay unchanged.
    /// </summary>
    internal static void CopyHeader(DataContainer source, DataContainer target)
    {
      target.UuidValue = source.UuidValue;
      target.LastUpdated = source.LastUpdated;
    }
    #endregion

    #region Error-Methoden

    /// <summary>
    /// Joins info messages for display. A single message is returned unchanged. Otherwise up to
    /// eight messages appear, each on its own line and prefixed with "-&gt; ", followed by "und
    /// weitere" when more exist. For example, ten messages give eight lines plus the suffix, and an
    /// empty list gives an empty string.
    /// </summary>
    public static string GetInfoMessageSummary(IList<string> infoMessageList)
    {
      StringBuilder sb = new StringBuilder();

      if (infoMessageList.Count == 1)
        return infoMessageList[0];
      else
      {
        for (int i = 0; i < Math.Min(8, infoMessageList.Count); i++)
        {
          if (i > 0) sb.Append(Environment.NewLine);
          sb.AppendFormat("-> {0}", infoMessageList[i]);
        }
        if (infoMessageList.Count > 8)
        {
          sb.Append(Environment.NewLine);
          sb.Append("und weitere");
        }

        return sb.ToString();
      }
    }

    /// <summary>
    /// Adds at most one summary message to the response. Errors take precedence over warnings, and
    /// warnings over info messages. Only errors set the status to Error, the other cases set it to
    /// OK, and with none of the three the status stays as the caller left it. Null arguments are
    /// replaced by empty ones.
    /// </summary>
    public static void AppendErrorsToResponse(DataServiceExecuteResponse response, ApplicationStateInfo errors, IList<string> infoMessageList)
    {
      if (errors == null)
        errors = new ApplicationStateInfo();

      if (infoMessageList == null)
        infoMessageList = new List<string>();

      // The count in the text is the total number of entries in errors, not just the error count.
      // For example, two errors and one warning give "(3)".
      if (errors.NumberOfErrors > 0)
      {
        response.Messages.Add(new DataActionResultMessage
        {
          Severity = DataActionResultMessageSeverity.Error,
          Message = string.Format("Fehlermeldungen vorhanden. ({0})", errors.Count),
          MessageCode = "SERVERERROR",
          Detail = errors.GetDescriptionSummary(),
          StackTrace = ""
        });
        response.Status = DataActionResultStatus.Error;
      }
      else if (errors.NumberOfWarnings > 0)
      {
        // Warnings are sent with severity Error, but the status stays OK, so the request counts as
        // successful.
        response.Messages.Add(new DataActionResultMessage
        {
          Severity = DataActionResultMessageSeverity.Error,
          Message = string.Format("Warnungen vorhanden. ({0})", errors.Count),
          MessageCode = "SERVERERROR",
          Detail = errors.GetDescriptionSummary(),
          StackTrace = ""
        });
        // format the errors and send it
        response.Status = DataActionResultStatus.OK;
      }
      else if (infoMessageList.Any())
      {
        // Info messages are only reported when there are no errors and no warnings. The detail
        // text comes from GetInfoMessageSummary.
        response.Messages.Add(new DataActionResultMessage
        {
          Severity = DataActionResultMessageSeverity.Information,
          Message = string.Format("Meldungen vorhanden. ({0})", infoMessageList.Count),
          MessageCode = "SERVERERROR",
          Detail = GetInfoMessageSummary(infoMessageList),
          StackTrace = ""
        });
        // format the info messages and send it.
        response.Status = DataActionResultStatus.OK;
      }
    }

    /// <summary>
    /// Applies the same precedence, texts and statuses as AppendErrorsToResponse, but to a
    /// DataActionResult.
    /// </summary>
    public static void AppendErrorsToResult(DataActionResult result, ApplicationStateInfo errors, IList<string> infoMessageList)
    {
      if (errors == null)
        errors = new ApplicationStateInfo();

      if (infoMessageList == null)
        infoMessageList = new List<string>();

      if (errors.NumberOfErrors > 0)
      {
        result.Messages.Add(new DataActionResultMessage
        {
          Severity = DataActionResultMessageSeverity.Error,
          Message = string.Format("Fehlermeldungen vorhanden. ({0})", errors.Count),
          MessageCode = "SERVERERROR",
          Detail = errors.GetDescriptionSummary(),
          StackTrace = ""
        });
        // As with the response variant, only real errors turn the status to Error.
        result.Status = DataActionResultStatus.Error;
      }
      else if (errors.NumberOfWarnings > 0)
      {
        result.Messages.Add(new DataActionResultMessage
        {
          Severity = DataActionResultMessageSeverity.Error,
          Message = string.Format("Warnungen vorhanden. ({0})", errors.Count),
          MessageCode = "SERVERERROR",
          Detail = errors.GetDescriptionSummary(),
          StackTrace = ""
        });
        // format the errors and send it
        result.Status = DataActionResultStatus.OK;
      }
      else if (infoMessageList.Any())
      {
        // Info messages appear here only when there are no errors or warnings.
        result.Messages.Add(new DataActionResultMessage
        {
          Severity = DataActionResultMessageSeverity.Information,
          Message = string.Format("Meldungen vorhanden. ({0})", infoMessageList.Count),
          MessageCode = "SERVERERROR",
          Detail = GetInfoMessageSummary(infoMessageList),
          StackTrace = ""
        });
        // format the info messages and send it.
        result.Status = DataActionResultStatus.OK;
      }
    }

    #endregion

  }
}
