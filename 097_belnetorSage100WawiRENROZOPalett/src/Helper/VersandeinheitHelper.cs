/*
 * Handles data-service calls for a shipping unit and its quantity-position dialog, loads a
 * shipping unit from the database, and writes values edited in the UI back onto the stored pallet
 * record. ExecuteMethod inspects the fields of the incoming data container and routes it to
 * ExecuteMainMethod or ExecuteMengenMethod. Each of these converts the container to an entity,
 * switches on the method name, converts the entity back, adds representation flags and collected
 * errors, and wraps the result in a status-200 response. MengeAendernPrepare and
 * MengeAendernExecute form a pair: Prepare stores a JSON snapshot of the selected position in
 * TmpDialogData, and Execute later reads it back. GetVersandeinheitMainContainer builds the
 * container from the pallet record and can add its detail lists, while CopyValuesFromUi compares
 * UI values against the record field by field and reports whether anything changed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.Core;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;

using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Chargen;
using belnetor.Shared;
using belnetor.Shared.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.GARRITIX;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.MengenPosition;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Versandeinheiten;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
  /// <summary>
  /// Holds no state of its own. Every method works only on the manager, mandant, containers and
  /// records passed in, so concurrent calls share nothing through this class.
  /// </summary>
  public static class VersandeinheitHelper
  {
    /// <summary>
    /// Picks the handler from the fields the container carries, not from the method name.
    /// Ladungstraeger together with IstInBestand selects the main path. MengeHandelseinheiten with
    /// neither of those fields selects the quantity path. Each path first does a trial conversion,
    /// and a conversion that throws is only logged, so control falls through. Example: a container
    /// that has Ladungstraeger but no IstInBestand matches neither condition and ends in the
    /// status-500 response below.
    /// </summary>
    public static Renlarex.Core.Data.DataContainer ExecuteMethod(VersandeinheitenManager manager, DataServiceExecuteRequest request, ref string fieldNameError)
    {
      try
      {
        DataContainer dcMain = request.Data;
        DataServiceExecuteResponse response;

        //Ladungstraeger und IstInBestand als Definition, dass das Paletten Main DataContainer ist
        if (dcMain.ContainsField("Ladungstraeger") && dcMain.ContainsField("IstInBestand"))
        {
          // Set only after the trial conversion succeeds. This keeps a container that has the
          // right fields but cannot be converted away from ExecuteMainMethod.
          bool mainConverted = false;
          try
          {
            // The converted object is thrown away. ExecuteMainMethod builds its own from
            // request.Data, so the trial only tests whether conversion works.
            var d = new VersandeinheitMainDataContainer(dcMain);
            d.FromDataContainer(manager.Mandant);
            mainConverted = true;
          }
          catch (Exception ex) { TraceLog.LogException(ex); }
          if (mainConverted)
            return ExecuteMainMethod(manager, request.MethodName, request.Data, request.NamedParameters, ref fieldNameError);
        }

        // Both negations keep this branch separate from the main branch. A container can never
        // match both, and one with just one of the two main fields matches neither.
        if (dcMain.ContainsField("MengeHandelseinheiten") && !dcMain.ContainsField("Ladungstraeger") && !dcMain.ContainsField("IstInBestand"))
        {
          bool mengenConverted = false;
          try
          {
            // This trial works the same way as the main one. Its object is also discarded, and
            // ExecuteMengenMethod converts request.Data again.
            var d = new VersandeinheitMengenPositionDataContainer(dcMain);
            d.FromDataContainer(manager.Mandant);
            mengenConverted = true;
          }
          catch (Exception ex) { TraceLog.LogException(ex); }
          if (mengenConverted)
            return ExecuteMengenMethod(manager, request.MethodName, request.Data, request.NamedParameters, ref fieldNameError);
        }

        // Reached when no field pattern matched or the matching trial conversion threw. The input
        // container is returned unchanged with status 500.
        response = new DataServiceExecuteResponse(dcMain) { Status = (DataActionResultStatus)500 };
        return response;
      }
      catch (Exception ex)
      {
        // The exception is logged and then rethrown with its original stack trace. The caller gets
        // the exception, not a response.
        TraceLog.LogException(ex);
        throw;
      }
    }
    
    /// <summary>
    /// Converts the data to a VersandeinheitMainContainer and runs one of four named operations on
    /// it. Unknown names throw NotImplementedException, which the outer catch logs and rethrows.
    /// Each case only sets the local flags, the focus data and the result container. The
    /// representation flags, focus tags and error messages are attached afterwards in a fixed
    /// order, so every case gets the same treatment. The response always has status 200, and
    /// failures reported in errors are carried inside the response.
    /// </summary>
    public static DataContainer ExecuteMainMethod(VersandeinheitenManager manager, string methodName, DataContainer data, NamedParameters namedParameters, ref string fieldNameError)
    {
      // Set only by GotoVersandeinheit and only when the manager returns a non-empty object id. It
      // drives the focus tag block after the switch.
      FocusCellData focusCellData = null;
      bool isDirty = false;                               //containerObject.EntityState = GarritixEntityState.Dirty
      bool modified = false;                              //containerObject.Modified = true
      bool removeConcurrency = false;                     //containerObject.RemoveConcurrency = true
      // Collects errors raised here (such as a missing selection) and anything copied from
      // manager.Errors. RepresentationHelper.AppendErrorsToResponse moves them into the response.
      var errors = new ApplicationStateInfo();
      IList<String> infoMessages = new List<String>();

      // Stays null when no position is selected. The response then falls back to the original
      // input container.
      VersandeinheitMainDataContainer dcMainResult = null;

      try
      {
        // Cleared at the start of every call, so a value from an earlier call never leaks into
        // this one.
        fieldNameError = string.Empty;

        var dtoMain = new VersandeinheitMainDataContainer(data);
        var versandeinheitMainContainer = dtoMain.FromDataContainer(manager.Mandant);

        var isDirtyOld = DataServiceHelper.GetIsDirtyTag(versandeinheitMainContainer.Bag);
        var isDirtyValueNew2 = HelperFunctions.GetDataServiceContextTagValue2(dtoMain, "IsDirty");
        var isDirtyValueNew3 = HelperFunctions.GetDataServiceContextTagValue(dtoMain, "IsDirty");

        switch (methodName)
        {
          // Converts the container back to a data container and makes no changes. isDirty,
          // modified and removeConcurrency all stay false.
          case "Test":
            dcMainResult = VersandeinheitMainDataContainer.ToDataContainer(manager.Mandant, versandeinheitMainContainer);
            var isDirtyValueXtest = HelperFunctions.GetDataServiceContextTagValue2(dcMainResult, "IsDirty");
            break;
          // Prepare must run before Execute on the same selected position. Prepare writes the JSON
          // snapshot into TmpDialogData, and Execute consumes it. If Execute runs first,
          // TmpDialogData is empty and nothing is restored, although modified is still set.
          case "MengeAendernPrepare":
          case "MengeAendernExecute":
            #region MengeAendernPrepare, MengeAendernExecute
            string jsonDTO = null;
            // Uses only the first selected, non-deleted position. Any other selected positions are
            // ignored.
            VersandeinheitPositionContainer selectedPosition = GetSelectedPalettePosition(versandeinheitMainContainer);

            if (selectedPosition == null)
            {
              // With no selection the error is recorded and dcMainResult stays null. The caller
              // receives its own data back with status 200 and this error attached.
              errors.AppendError(25020, "Keine Position selektiert.");
            }
            else
            {
              VersandeinheitMengenPosition selectedMengenPosition = null;
              if (methodName == "MengeAendernPrepare")
              {
                selectedMengenPosition = PositionContainerToMengenPosition(manager.Mandant, selectedPosition);
                // The flag is reset on every Prepare, so a new dialog never starts out as already
                // saved.
                selectedMengenPosition.DialogGespeichert = false;

                // Both JSON fields are cleared before serializing. Without this, an earlier
                // snapshot would be nested inside the new one, and each Prepare would make the
                // JSON larger.
                selectedMengenPosition.MengenPositionJson = null;
                selectedMengenPosition.MengenPositionJsonResult = null;
                jsonDTO = Newtonsoft.Json.JsonConvert.SerializeObject(selectedMengenPosition);
                // The fresh snapshot is stored in the object after serialization, so it does not
                // contain itself.
                selectedMengenPosition.MengenPositionJson = jsonDTO;

                selectedPosition.TmpDialogData = null;
                selectedPosition.TmpDialogData = selectedMengenPosition.MengenPositionJson;//auch kopieren in prepare, damit direkt greifbar
              }
              else
              {
                // Execute reads the snapshot that Prepare left on the position, possibly after a
                // dialog edited it through the data container.
                jsonDTO = selectedPosition.TmpDialogData;
                // An empty or whitespace snapshot skips the restore. The position keeps its
                // current values, but modified is still set to true below.
                if (!string.IsNullOrWhiteSpace(jsonDTO))
                {
                  try
                  {
                    // A malformed snapshot is written to the console and rethrown. The outer catch
                    // then logs it, and the caller gets an exception instead of a response.
                    selectedMengenPosition = Newtonsoft.Json.JsonConvert.DeserializeObject<VersandeinheitMengenPosition>(jsonDTO);
                    PositionContainerFillFromMengenPosition(manager.Mandant, selectedPosition, selectedMengenPosition);
                    // Cleared after a successful restore, so a repeated Execute finds nothing and
                    // cannot apply the same snapshot twice.
                    selectedPosition.TmpDialogData = null;
                  }
                  catch (Exception ex)
                  {
                    Console.WriteLine(ex);
                    throw;
                  }
                }
                modified = true;
              }

              // Built after the restore, so the returned container holds the values copied back
              // from the snapshot.
              dcMainResult = VersandeinheitMainDataContainer.ToDataContainer(manager.Mandant, versandeinheitMainContainer);
              isDirty = true;
              // Copies whatever the manager holds at this point into the response. This can
              // include entries the manager recorded before this call.
              if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);
              if (manager.InfoMessageList.Any()) infoMessages.AddRange(manager.InfoMessageList);
            }
            #endregion
            break;
          // Takes the same snapshot as MengeAendernPrepare into TmpDialogData. It does not reset
          // DialogGespeichert and does not set modified.
          case "DialogOeffnenPrepare":
            #region DialogOeffnenPrepare
            // jsonDTO is the variable declared in the previous case. C# switch sections share one
            // scope, so it is assigned here instead of redeclared.
            jsonDTO = null;
            VersandeinheitPositionContainer selectedPositionDialOpenPrep = GetSelectedPalettePosition(versandeinheitMainContainer);
            if (selectedPositionDialOpenPrep == null)
            {
              errors.AppendError(25020, "Keine Position selektiert.");
            }
            else
            {
              // Declared inside this else block, which is a separate scope, so reusing the name
              // from the earlier case is legal.
              VersandeinheitMengenPosition selectedMengenPosition = null;
              if (methodName == "DialogOeffnenPrepare")
              {
                selectedMengenPosition = PositionContainerToMengenPosition(manager.Mandant, selectedPositionDialOpenPrep);
                selectedMengenPosition.MengenPositionJson = null;
                selectedMengenPosition.MengenPositionJsonResult = null;
                jsonDTO = Newtonsoft.Json.JsonConvert.SerializeObject(selectedMengenPosition);
                selectedMengenPosition.MengenPositionJson = jsonDTO;

                selectedPositionDialOpenPrep.TmpDialogData = null;
                selectedPositionDialOpenPrep.TmpDialogData = selectedMengenPosition.MengenPositionJson;//auch kopieren in prepare, damit direkt greifbar
              }
              else
              {
                jsonDTO = selectedPositionDialOpenPrep.TmpDialogData;
                if (!string.IsNullOrWhiteSpace(jsonDTO))
                {
                  try
                  {
                    selectedMengenPosition = Newtonsoft.Json.JsonConvert.DeserializeObject<VersandeinheitMengenPosition>(jsonDTO);
                    PositionContainerFillFromMengenPosition(manager.Mandant, selectedPositionDialOpenPrep, selectedMengenPosition);
                    selectedPositionDialOpenPrep.TmpDialogData = null;
                  }
                  catch (Exception ex)
                  {
                    Console.WriteLine(ex);
                    throw;
                  }
                }
              }
              // Like the MengeAendern cases, this sets isDirty and copies the manager's errors and
              // messages only when a position was selected.
              dcMainResult = VersandeinheitMainDataContainer.ToDataContainer(manager.Mandant, versandeinheitMainContainer);
              isDirty = true;
              if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);
              if (manager.InfoMessageList.Any()) infoMessages.AddRange(manager.InfoMessageList);
            }
            #endregion
            break;
          case "GotoVersandeinheit":
            #region GotoVersandeinheit
            {
              // Returns null when FunctionCallParameter3 is missing or has no usable Aufrufer
              // value. The manager is then called with a null caller.
              string aufrufer = GetAufrufer(namedParameters);
              string objectID;
              // A null result from the manager is replaced by an empty container for the same
              // mandant. This ensures ToDataContainer always gets a non-null container.
              versandeinheitMainContainer = manager.GotoVersandeinheit(versandeinheitMainContainer, aufrufer, out objectID) ??
                new VersandeinheitMainContainer(manager.Mandant);

              dcMainResult = VersandeinheitMainDataContainer.ToDataContainer(manager.Mandant, versandeinheitMainContainer);

              if (!string.IsNullOrEmpty(objectID))
              {
                string fieldName = string.Empty;
                string columnname = string.Empty;

                // Comparison uses the current culture and ignores case, so "kommissionierungin"
                // also matches. Any other caller leaves fieldName and columnname empty, and the
                // focus then carries only the UUID.
                if (string.Equals(aufrufer, "KommissionierungIn", StringComparison.CurrentCultureIgnoreCase))
                {
                  fieldName = "KommissionierungIn";
                  columnname = "VersandeinheitFormatiert";
                }
                else if (string.Equals(aufrufer, "KommissionierungOut", StringComparison.CurrentCultureIgnoreCase))
                {
                  fieldName = "KommissionierungOut";
                  columnname = "VersandeinheitFormatiert";
                }

                // objectID later goes to Guid.Parse. A non-empty value that is not in GUID format
                // throws there and ends in the outer catch.
                focusCellData = new FocusCellData { FocusFieldname = fieldName, FocusUuid = objectID, FocusColumnname = columnname };
              }

              isDirty = true;
              // Along with isDirty, this flag goes to SetRepresentationInformation as
              // removeConcurrency. No other case in this method sets it.
              removeConcurrency = true;
              if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);
              if (manager.InfoMessageList.Any()) infoMessages.AddRange(manager.InfoMessageList);
            }
            #endregion
            break;
          default:
            // The message includes the unknown name. The exception goes through the outer catch,
            // which logs it and rethrows it.
            throw new NotImplementedException("Die Methode '" + methodName + "' ist nicht implementiert.");
        }

        // Runs for every case after the switch. It receives the converted container and the flags
        // that the chosen case collected.
        VersandeinheitMainRepresentationHelper.SetRepresentationInformation(versandeinheitMainContainer, dcMainResult, isDirty, modified, removeConcurrency);

        // Only GotoVersandeinheit can produce focus data. For the other methods no focus tags are
        // written.
        if (focusCellData != null)
        {
          RepresentationInformationTagsManager ritm = new RepresentationInformationTagsManager(dcMainResult);
          // An empty FocusUuid becomes Guid.Empty instead of going through Guid.Parse, which would
          // throw on an empty string.
          ritm.SetFocusedCellParams.Add(new SetFocusedCellParam()
          {
            FocusedFieldname = focusCellData.FocusFieldname,
            FocusedUUID = string.IsNullOrEmpty(focusCellData.FocusUuid) ? Guid.Empty : Guid.Parse(focusCellData.FocusUuid),
            FocusedColumnname = focusCellData.FocusColumnname
          });
          // Writes the collected focus parameters into dcMainResult. This must happen before the
          // response wraps that container.
          ritm.Build(dcMainResult);
        }

        // The status is 200 whether or not errors were recorded. Errors reach the caller only
        // through AppendErrorsToResponse on the next step.
        DataServiceExecuteResponse response = dcMainResult == null
          ? new DataServiceExecuteResponse(data) { Status = (DataActionResultStatus)200 }
          : new DataServiceExecuteResponse(dcMainResult) { Status = (DataActionResultStatus)200 };

        // Append Garritix errors and result to the response message
        RepresentationHelper.AppendErrorsToResponse(response, errors, infoMessages);

        return response;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        // The exception is recorded and rethrown. The caller therefore gets the exception and no
        // response object.
        errors.AppendException(ex); throw;
      }
    }

    /// <summary>
    /// Handles the quantity dialog for a single position. It follows the same steps as
    /// ExecuteMainMethod but works on a VersandeinheitMengenPosition. DialogOeffnenPrepare restores
    /// the last dialog state from the JSON snapshot. The two Changed methods recompute the
    /// dependent quantities after the user edits one of them. None of the cases here sets modified
    /// or removeConcurrency.
    /// </summary>
    public static Renlarex.Core.Data.DataContainer ExecuteMengenMethod(VersandeinheitenManager manager, string methodName, DataContainer data, NamedParameters namedParameters, ref string fieldNameError)
    {
      FocusCellData focusCellData = null;
      bool isDirty = false;                               //containerObject.EntityState = GarritixEntityState.Dirty
      bool modified = false;                              //containerObject.Modified = true
      bool removeConcurrency = false;                     //containerObject.RemoveConcurrency = true
      var errors = new ApplicationStateInfo();
      IList<String> infoMessages = new List<String>();

      VersandeinheitMengenPositionDataContainer dcMainResult = null;

      try
      {
        fieldNameError = string.Empty;

        var dtoMain = new VersandeinheitMengenPositionDataContainer(data);
        // The entity built here is changed directly by the cases below and then converted back
        // into dcMainResult.
        VersandeinheitMengenPosition versandeinheitMenge = dtoMain.FromDataContainer(manager.Mandant);

        var isDirtyOld = DataServiceHelper.GetIsDirtyTag(versandeinheitMenge.Bag);
        var isDirtyValueNew2 = HelperFunctions.GetDataServiceContextTagValue2(dtoMain, "IsDirty");
        var isDirtyValueNew3 = HelperFunctions.GetDataServiceContextTagValue(dtoMain, "IsDirty");

        switch (methodName)
        {
          case "Test":
            dcMainResult = VersandeinheitMengenPositionDataContainer.ToDataContainer(manager.Mandant, versandeinheitMenge);
            var isDirtyValueXtest = HelperFunctions.GetDataServiceContextTagValue2(dcMainResult, "IsDirty");
            break;
          // MengenPositionJson holds the snapshot written by ExecuteMainMethod's Prepare step. The
          // snapshot is applied only when it parses and belongs to the same position, which is
          // checked through CollectionKey.
          case "DialogOeffnenPrepare":
            string jsonDTO = null;

            VersandeinheitMengenPosition lastExecutionMengenPosition = null;
            string mengenPositionJson = versandeinheitMenge.MengenPositionJson;

            if (!string.IsNullOrWhiteSpace(mengenPositionJson))
            {
              try
              {
                // A snapshot that cannot be parsed is only logged. lastExecutionMengenPosition
                // stays null, and the entity keeps its current values.
                lastExecutionMengenPosition = Newtonsoft.Json.JsonConvert.DeserializeObject<VersandeinheitMengenPosition>(mengenPositionJson);
              }
              catch (Exception ex)
              {
                TraceLog.LogException(ex);
              }
            }

            // The key check keeps a snapshot of one position from overwriting the quantities of
            // another.
            if (lastExecutionMengenPosition != null && lastExecutionMengenPosition.CollectionKey == versandeinheitMenge.CollectionKey)
            {
              ReflectionHelper.CopyProperties(lastExecutionMengenPosition, versandeinheitMenge);
              // The snapshot was serialized with MengenPositionJson set to null, so copying from
              // it can clear this field. It is set back explicitly so the entity still carries its
              // snapshot.
              versandeinheitMenge.MengenPositionJson = mengenPositionJson;
              versandeinheitMenge.MengenPositionJsonResult = null;
            }

            // Reached for both outcomes, snapshot applied or not, so the dialog always gets a
            // result container.
            dcMainResult = VersandeinheitMengenPositionDataContainer.ToDataContainer(manager.Mandant, versandeinheitMenge);
            isDirty = true;
            if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);
            if (manager.InfoMessageList.Any()) infoMessages.AddRange(manager.InfoMessageList);
            break;
          // Each handler recomputes the values derived from the quantity the user just edited.
          // Missing nullable inputs count as zero through GetValueOrDefault.
          case "MengeHandelChanged":
          case "MengeVerbraucherChanged":
            #region MengeHandelChanged, MengeVerbraucherChanged
            {
              string err = null;
              if (methodName == "MengeHandelChanged")
              {
                // Example: 3 trade units with a conversion of 12 give a base quantity of 36. A
                // null factor gives 0.
                versandeinheitMenge.MengeBasis = versandeinheitMenge.MengeHandelseinheiten.GetValueOrDefault() *
                versandeinheitMenge.MengeHandelseinheitUmrechnung.GetValueOrDefault();

                // Without a consumer unit type, or with a ratio of 0, the consumer quantity is
                // cleared to null instead of being computed.
                if (!versandeinheitMenge.MengeartVerbrauchereinheit.HasValue ||
                    versandeinheitMenge.MengeVerbrauchereinheitenJeHandelseinheit.GetValueOrDefault() == 0)
                {
                  versandeinheitMenge.MengeVerbrauchereinheiten = null;
                }
                else
                {
                  // Decimal.Round uses banker's rounding by default. Example: 1.25 trade units × 2
                  // per unit = 2.5, which with MengeVerbrauchereinheitNks 0 becomes 2, not 3.
                  versandeinheitMenge.MengeVerbrauchereinheiten =
                    Decimal.Round(versandeinheitMenge.MengeHandelseinheiten.GetValueOrDefault() * versandeinheitMenge.MengeVerbrauchereinheitenJeHandelseinheit.GetValueOrDefault(), versandeinheitMenge.MengeVerbrauchereinheitNks);
                }
                // The new base quantity is given to the charge only when exactly one charge
                // exists. With zero or several charges no amounts are changed, because splitting
                // across several charges would be ambiguous.
                if (versandeinheitMenge.MitChargen && versandeinheitMenge.Chargen.Count == 1) //Bei der Handlereinheitenmenge werden evtl. ausgewählte Chargen aktualisiert
                {
                  versandeinheitMenge.Chargen.First().Menge = versandeinheitMenge.MengeBasis;
                  versandeinheitMenge.ChargenText = versandeinheitMenge.ToChargenText();
                }
              }
              else if (methodName == "MengeVerbraucherChanged")
              {
                // The same check as above protects the division in the else branch from a zero
                // ratio.
                if (!versandeinheitMenge.MengeartVerbrauchereinheit.HasValue ||
                    versandeinheitMenge.MengeVerbrauchereinheitenJeHandelseinheit.GetValueOrDefault() == 0)
                {
                  string message = "Es ist keine Umrechnung für Menge Verbrauchereinheiten je Handelseinheit festgelegt.";

                  TraceLog.LogError(message);
                  // Recorded as a warning, so the call still returns a result. Because
                  // MengeHandelseinheiten is set to null here, the base quantity below becomes 0.
                  errors.AppendWarning(25020, message);

                  versandeinheitMenge.MengeHandelseinheiten = null;
                }
                else
                {
                  // Example: 30 consumer units / 12 per trade unit = 2.5, which with
                  // MengeHandelseinheitNks 0 becomes 2 under banker's rounding.
                  versandeinheitMenge.MengeHandelseinheiten =
                    Decimal.Round(versandeinheitMenge.MengeVerbrauchereinheiten.GetValueOrDefault() / versandeinheitMenge.MengeVerbrauchereinheitenJeHandelseinheit.GetValueOrDefault(), versandeinheitMenge.MengeHandelseinheitNks);
                }

                double mengeBasisValue = (double)versandeinheitMenge.MengeVerbrauchereinheiten.GetValueOrDefault() *
                  versandeinheitMenge.MengeVerbrauchereinheitUmrechnung.GetValueOrDefault();
                double mengeBasisRoundedValue = Math.Round(mengeBasisValue, versandeinheitMenge.MengeBasisNks);

                // The base quantity comes from the rounded trade quantity, not from the consumer
                // quantity. With the example above and a trade conversion of 1, the result is 2,
                // not 2.5.
                versandeinheitMenge.MengeBasis = versandeinheitMenge.MengeHandelseinheiten.GetValueOrDefault() *
                  versandeinheitMenge.MengeHandelseinheitUmrechnung.GetValueOrDefault();

                // Same single-charge rule as in MengeHandelChanged. It is applied after MengeBasis
                // is recomputed, so the charge gets the new value.
                if (versandeinheitMenge.MitChargen && versandeinheitMenge.Chargen.Count == 1) //Bei der Handlereinheitenmenge werden evtl. ausgewählte Chargen aktualisiert
                {
                  versandeinheitMenge.Chargen.First().Menge = versandeinheitMenge.MengeBasis;
                  versandeinheitMenge.ChargenText = versandeinheitMenge.ToChargenText();
                }
              }

              // Built after all recomputation, so the dialog sees the updated quantities, charge
              // text and any warning.
              dcMainResult = VersandeinheitMengenPositionDataContainer.ToDataContainer(manager.Mandant, versandeinheitMenge);
              isDirty = true;
              if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);
              if (manager.InfoMessageList.Any()) infoMessages.AddRange(manager.InfoMessageList);
            }
            #endregion
            break;
          default:
            // Only Test, DialogOeffnenPrepare and the two Changed methods are accepted here. Every
            // other name throws.
            throw new NotImplementedException("Die Methode '" + methodName + "' ist nicht implementiert.");
        }

        // Uses the quantity-position variant of the representation helper. Only isDirty can be
        // true when this line is reached.
        VersandeinheitMengenRepresentationHelper.SetRepresentationInformation(versandeinheitMenge, dcMainResult, isDirty, modified, removeConcurrency);

        if (focusCellData != null)
        {
          RepresentationInformationTagsManager ritm = new RepresentationInformationTagsManager(dcMainResult);
          ritm.SetFocusedCellParams.Add(new SetFocusedCellParam()
          {
            FocusedFieldname = focusCellData.FocusFieldname,
            FocusedUUID = string.IsNullOrEmpty(focusCellData.FocusUuid) ? Guid.Empty : Guid.Parse(focusCellData.FocusUuid),
            FocusedColumnname = focusCellData.FocusColumnname
          });
          ritm.Build(dcMainResult);
        }

        // Every case that does not throw sets dcMainResult. The status is always 200, and warnings
        // are carried in the response messages.
        DataServiceExecuteResponse response = dcMainResult == null
          ? new DataServiceExecuteResponse(data) { Status = (DataActionResultStatus)200 }
          : new DataServiceExecuteResponse(dcMainResult) { Status = (DataActionResultStatus)200 };

        // Append Garritix errors and result to the response message
        RepresentationHelper.AppendErrorsToResponse(response, errors, infoMessages);

        return response;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        errors.AppendException(ex); throw;
      }
    }

    /// <summary>
    /// Checks ExistParameter before each ShortValues lookup, so a position without the IsSelected
    /// or IsDeleted tag does not cause a lookup of a missing key. A missing IsDeleted tag counts as
    /// not deleted. Returns null when no position matches, and only the first in list order when
    /// several do.
    /// </summary>
    private static VersandeinheitPositionContainer GetSelectedPalettePosition(VersandeinheitMainContainer versandeinheitMainContainer)
    {
      var selectedPosition =
        versandeinheitMainContainer.Positionen.FirstOrDefault(
          p => p.Bag != null && p.Bag.ExistParameter("IsSelected") && p.Bag.ShortValues["IsSelected"] != 0
          && (!p.Bag.ExistParameter("IsDeleted") || p.Bag.ExistParameter("IsDeleted") && p.Bag.ShortValues["IsDeleted"] == 0));
      return selectedPosition;
    }

    /// <summary>
    /// Uses the same selection and deletion rules as GetSelectedPalettePosition but returns every
    /// match as a new list. The list is empty, not null, when nothing is selected.
    /// kommissionierungIn chooses between the KommissionierungIn and KommissionierungOut lists.
    /// </summary>
    internal static IList<VersandeinheitKommissionierungInOutItem> GetSelectedKommissionierungInOutItems(VersandeinheitMainContainer versandeinheitMainContainer, bool kommissionierungIn)
    {
      var kommInOutItems = kommissionierungIn ? versandeinheitMainContainer.KommissionierungIn : versandeinheitMainContainer.KommissionierungOut;

      var selectedItems =
        kommInOutItems.Where(
          p => p.Bag != null && p.Bag.ExistParameter("IsSelected") && p.Bag.ShortValues["IsSelected"] != 0
          && (!p.Bag.ExistParameter("IsDeleted") || p.Bag.ExistParameter("IsDeleted") && p.Bag.ShortValues["IsDeleted"] == 0)).ToList();
      return selectedItems;
    }

    /// <summary>
    /// Looks only at the named parameter FunctionCallParameter3. The caller value is extracted only
    /// when the text contains "Aufrufer:=", and the extraction is done by Expression.GetParameter.
    /// A missing parameter, a missing key or a blank result all give null.
    /// </summary>
    private static string GetAufrufer(NamedParameters namedParameters)
    {
      string functionCallParams = namedParameters.FirstOrDefault(p => p.Name == "FunctionCallParameter3")?.Value;
      if (functionCallParams != null)
      {
        if (functionCallParams.Contains("Aufrufer:="))
        {
          string aufrufer = ConversionHelper.ToString(Expression.GetParameter(functionCallParams, "Aufrufer"));
          if (!string.IsNullOrWhiteSpace(aufrufer))
            return aufrufer;
        }
      }
      return null;
    }

    /// <summary>
    /// Every field defaults to an empty string. Unset names stay empty, and an unset UUID becomes
    /// Guid.Empty when the focus tags are built.
    /// </summary>
    internal class FocusCellData
    {
      public String FocusUuid = String.Empty; // CollectionKey
      public String FocusColumnname = String.Empty; // optional
      public String FocusFieldname = String.Empty; // optional
    }

    /// <summary>
    /// Loads a shipping unit and runs the load GARRITIX. With deep set, it also loads all detail lists.
    /// Any failure, including GARRITIX errors, is logged and yields null rather than an exception.
    /// </summary>
    public static VersandeinheitMainContainer GetVersandeinheitMainContainer(Mandant man, long versandeinheit, short belegjahr, bool deep)
    {
      // Fixed order: read the base record, run the load callback on the shallow container, then
      // add detail lists only when deep is set. The callback therefore never sees positions or
      // other detail lists.
      try
      {
        PaletteItem paletteItem;
        // The pallet record from the first read is passed on to ReadVersandeinheitPositionen.
        // Positions are built from it without reading the record again.
        VersandeinheitMainContainer result = GetVersandeinheitMainContainerIntern(man, versandeinheit, belegjahr, out paletteItem);
        // GetVersandeinheitMainContainerIntern returns null both when the record does not exist
        // and when reading it fails, and both cases end here.
        if (result == null) return null;

        // GARRITIX aufrufen
        #region GARRITIX aufrufen
        string callbackFunction = "belnetorVersandeinheitMainContainerLoad";

        ApplicationStateInfo errors = new ApplicationStateInfo();
        // The context wraps the container that was just read and the local errors object. The
        // callback reports its problems by adding entries to that object.
        var garritixContextPaletteMainContainerLoad = new GarritixContextVersandeinheitMainContainer(result, errors, false);

        man.ExecuteGARRITIX(callbackFunction, garritixContextPaletteMainContainerLoad);

        // GARRITIX errors abort loading through the exception below, which the outer catch turns into
        // null. GARRITIX warnings are only logged.
        if (errors.NumberOfErrors > 0)
        {
          throw new ApplicationException(
            $"{errors.GetDescriptionSummary()} - GARRITIX {callbackFunction}");
        }
        // Reached only when there are no errors, so any remaining entries are warnings or other
        // non-error messages.
        if (errors.Any())
          TraceLog.Logger.Warning($"{errors.GetDescriptionSummary()} - GARRITIX {callbackFunction}");
        #endregion
        if (!deep) { return result; }

        // Positions come from the record already in memory, and the other lists are read from the
        // database. An exception in any step goes to the outer catch, which discards the partly
        // filled container and returns null.
        ReadVersandeinheitPositionen(man, result, paletteItem);
        ReadVersandeinheitReferenzenEkVk(man, result);
        ReadVersandeinheitLagerbewegungen(man, result);
        ReadVersandeinheitRueckmeldungen(man, result);
        ReadVersandeinheitKommissionierungInOut(man, result);
        ReadVersandeinheitChildPaletten(man, result);
        ReadVersandeinheitTracking(man, result);

        return result;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        return null;
      }
    }

    /// <summary>
    /// Reads the pallet record through the main device's current connection and transaction. It
    /// then adds the newest active lock comment and special release, the storage location names,
    /// the load carrier name, the layer-separator text and the RFID parts. paletteItem can already
    /// be set when a later step throws, but the method still returns null, and the caller then
    /// ignores paletteItem.
    /// </summary>
    private static VersandeinheitMainContainer GetVersandeinheitMainContainerIntern(Mandant man, long versandeinheit, short belegjahr, out PaletteItem paletteItem)
    {
      paletteItem = null;

      try
      {
        // Keyed by mandant id, shipping unit number and document year. A missing record gives
        // null, and no further queries are made.
        paletteItem = new PaletteData().Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, versandeinheit, belegjahr);
        if (paletteItem == null) return null;

        var result = new VersandeinheitMainContainer(paletteItem);

        // Sorting by FreigabeDatum in descending order and taking the first entry picks the newest
        // active lock reason. Entries with a null date sort last.
        var sperrgrund = PaletteSperrgrundData.GetAktiv(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, versandeinheit, belegjahr).OrderByDescending(c => c.FreigabeDatum).FirstOrDefault();
        if (sperrgrund != null) { result.SperrgrundKommentar = sperrgrund.Kommentar; }
        var sonderfreigabe = PaletteSonderFreigabeData.GetAktiv(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, versandeinheit, belegjahr).OrderByDescending(c => c.FreigabeDatum).FirstOrDefault();
        if (sonderfreigabe != null) { result.Sonderfreigabe = sonderfreigabe.Sonderfreigabe; }
        // A null LagerplatzID is looked up as 0. If no location is found, both name fields become
        // null through the null-conditional access.
        var lagerplatzItem = man.MainDevice.Entities.Lagerplaetze.GetItem(result.LagerplatzID.GetValueOrDefault(), man.Id);
        result.LagerplatzKurzbezeichnung = lagerplatzItem?.KurzbezeichnungValue;
        result.LagerplatzBezeichnung = lagerplatzItem?.PlatzbezeichnungValue;
        result.LadungstraegerText = paletteItem.Ladungstraeger?.Ladungstraeger;

        List<string> ltList = new List<string>();
        List<LadungstraegerItem> lagentrenner = paletteItem.LadungstraegerCol.Where(p => p.Typ == Ladungstraegertyp.Lagentrenner).ToList();
        // Example: separator L1 with Anzahl 4 and factor 1 gives "L1 (4)". With factor 2 it gives
        // "L1 (4 x 2)". Several separators are joined with ";".
        lagentrenner.ForEach(p => ltList.Add(p.AnzahlFaktor == 1 ? $"{p.Ladungstraeger} ({p.Anzahl})" : $"{p.Ladungstraeger} ({p.Anzahl} x {p.AnzahlFaktor})"));
        result.LagentrennerText = String.Join(";", ltList);

        string rfidHeader = null;
        string rfidFilterValue = null;
        string rfidPartition = null;
        string rfidCompanyPrefix = null;
        string rfidSerialNr = null;
        string rfidUnallocated = null;
        RFID rfidClass = new RFID();
        // The RFID value is split into six parts through the ref variables, which are then copied
        // onto the container.
        rfidClass.ParseRFID_SSCC96(result.RFID, ref rfidHeader, ref rfidFilterValue, ref rfidPartition, ref rfidCompanyPrefix, ref rfidSerialNr, ref rfidUnallocated, null);
        result.RfidHeader = rfidHeader;
        result.RfidFilterValue = rfidFilterValue;
        result.RfidPartition = rfidPartition;
        result.RfidCompanyPrefix = rfidCompanyPrefix;
        result.RfidSerialNr = rfidSerialNr;
        result.RfidUnallocated = rfidUnallocated;
        // The check state is reset on every load, so a container read fresh never reports an
        // earlier RFID check as done.
        result.RfidChecked = false;
        result.RfidGeprueftDatum = null;

        return result;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        return null;
      }
    }

    /// <summary>
    /// Adds only top-level positions directly. AddVersandeinheitPositionContainer then adds their
    /// sub-positions recursively.
    /// </summary>
    private static void ReadVersandeinheitPositionen(Mandant man, VersandeinheitMainContainer container, PaletteItem paletteItem)
    {
      paletteItem.Positionen.ForEach(p => { AddVersandeinheitPositionContainer(man, container, p, null); });
    }

    /// <summary>
    /// Purchase references go to ReferenzenEk, sales references to ReferenzenVk. Each list is read
    /// with its own query for the same unit and year.
    /// </summary>
    private static void ReadVersandeinheitReferenzenEkVk(Mandant man, VersandeinheitMainContainer container)
    {
      IEnumerable<VersandeinheitReferenzenEkVkItem> tmp = AbfBelegeData.GetVersandeinheitReferenzenEkVk(man, Erfassungsart.Einkauf,
        container.Versandeinheit, container.Belegjahr);
      tmp.ToList().ForEach(p => container.ReferenzenEk.Add(p));

      tmp = AbfBelegeData.GetVersandeinheitReferenzenEkVk(man, Erfassungsart.Verkauf,
        container.Versandeinheit, container.Belegjahr);
      tmp.ToList().ForEach(p => container.ReferenzenVk.Add(p));
    }

    /// <summary>
    /// The flag true reads the incoming picking entries and false reads the outgoing ones. Each set
    /// is added to its own list.
    /// </summary>
    private static void ReadVersandeinheitKommissionierungInOut(Mandant man, VersandeinheitMainContainer container)
    {
      IEnumerable<VersandeinheitKommissionierungInOutItem> tmp = KommissionierungData.GetVersandeinheitKommissionierungInOut(man, true, container.Versandeinheit, container.Belegjahr);
      tmp.ToList().ForEach(p => container.KommissionierungIn.Add(p));

      tmp = KommissionierungData.GetVersandeinheitKommissionierungInOut(man, false, container.Versandeinheit, container.Belegjahr);
      tmp.ToList().ForEach(p => container.KommissionierungOut.Add(p));
    }

    /// <summary>
    /// Each stock movement gets its variant text and article data before it is added. If the
    /// article is not found, the unit and decimal fields stay as the query delivered them.
    /// </summary>
    private static void ReadVersandeinheitLagerbewegungen(Mandant man, VersandeinheitMainContainer container)
    {
      IEnumerable<VersandeinheitLagerbewegungenItem> tmp = PalettenDataLager.GetLagerbewegungen(man, container.Versandeinheit, container.Belegjahr);
      foreach (var item in tmp.ToList())
      {
        // The variant text is requested together with the article's matchcode, for the variant id
        // and article number of each movement.
        item.AuspraegungText = man.WawiMethods.GetArtikelVariantenText(item.AuspraegungId, ArtikelVariantenTextType.wartMitMatchcode, item.Artikelnummer);
        var artikelData = man.MainDevice.Entities.Artikel.GetItem(item.Artikelnummer, man.Id);
        if (artikelData != null)
        {
          item.ArtikelMatchcode = artikelData.MatchcodeValue;
          item.Basismengeneinheit = artikelData.BasismengeneinheitValue;
          item.DezimalstellenBasis = artikelData.DezimalstellenBasisValue;
          item.Lagermengeneinheit = artikelData.LagermengeneinheitValue;
          item.DezimalstellenLager = artikelData.DezimalstellenLagerValue;
        }
        container.Lagerbewegungen.Add(item);
      }
    }

    /// <summary>
    /// Works like ReadVersandeinheitLagerbewegungen but copies only the matchcode and the stock
    /// unit fields from the article.
    /// </summary>
    private static void ReadVersandeinheitRueckmeldungen(Mandant man, VersandeinheitMainContainer container)
    {
      IEnumerable<VersandeinheitRueckmeldungenItem> tmp = PalettenDataPps.GetRueckmeldungen(man, container.Versandeinheit, container.Belegjahr);
      foreach (var item in tmp.ToList())
      {
        item.AuspraegungText = man.WawiMethods.GetArtikelVariantenText(item.AuspraegungId, ArtikelVariantenTextType.wartMitMatchcode, item.Artikelnummer);
        var artikelData = man.MainDevice.Entities.Artikel.GetItem(item.Artikelnummer, man.Id);
        if (artikelData != null)
        {
          item.ArtikelMatchcode = artikelData.MatchcodeValue;
          item.Lagermengeneinheit = artikelData.LagermengeneinheitValue;
          item.DezimalstellenLager = artikelData.DezimalstellenLagerValue;
        }
        container.Rueckmeldungen.Add(item);
      }
    }

    /// <summary>
    /// Adds each child pallet returned for this unit and year to ChildPaletten, in the order the
    /// query returns them.
    /// </summary>
    private static void ReadVersandeinheitChildPaletten(Mandant man, VersandeinheitMainContainer container)
    {
      IEnumerable<VersandeinheitChildPalettenItem> tmp = PalettenData.GetVersandeinheitChildPaletten(man, container.Versandeinheit, container.Belegjahr);
      tmp.ToList().ForEach(p => container.ChildPaletten.Add(p));
    }

    /// <summary>
    /// Adds each tracking entry returned for this unit and year to Tracking, in the order the query
    /// returns them.
    /// </summary>
    private static void ReadVersandeinheitTracking(Mandant man, VersandeinheitMainContainer container)
    {
      IEnumerable<VersandeinheitTrackingItem> tmp = PalettenTrackingData.GetVersandeinheitTracking(man, container.Versandeinheit, container.Belegjahr);
      tmp.ToList().ForEach(p => container.Tracking.Add(p));
    }

    /// <summary>
    /// Builds one position container and adds it to the flat Positionen list before its
    /// sub-positions, so the list is in depth-first order. The display number carries the parent's
    /// path. Example: position 3 under 1 becomes "1.3", and its child 7 becomes "1.3.7". Exceptions
    /// are logged and rethrown, so one bad position makes the whole load return null.
    /// </summary>
    private static void AddVersandeinheitPositionContainer(Mandant man, VersandeinheitMainContainer container, PalettePosItem palPosItem, string posPrefix)
    {
      try
      {
        VersandeinheitPositionContainer positionContainer = new VersandeinheitPositionContainer(man, palPosItem);
        if (string.IsNullOrWhiteSpace(posPrefix))
          positionContainer.Position = palPosItem.StID.ToString();
        else
          positionContainer.Position = posPrefix + "." + palPosItem.StID.ToString();

        positionContainer.AuspraegungText = man.WawiMethods.GetArtikelVariantenText(positionContainer.AuspraegungID.GetValueOrDefault(), ArtikelVariantenTextType.wartMitMatchcode, positionContainer.Artikelnummer);

        var artikelData = man.MainDevice.Entities.Artikel.GetItem(positionContainer.Artikelnummer, man.Id);
        // Without an article record, MitChargen and MitSeriennummern keep the values set by the
        // constructor.
        if (artikelData != null)
        {
          positionContainer.MitChargen = artikelData.ChargenpflichtValue != 0;
          positionContainer.MitSeriennummern = artikelData.NachweispflichtValue != 0;
        }
        // Null quantities and decimal places from the record become 0.
        positionContainer.MengeBasis = palPosItem.MengeBasis.GetValueOrDefault();
        positionContainer.MengeBasisNks = palPosItem.MengeBasisNKS.GetValueOrDefault();
        positionContainer.Chargen.Merge(palPosItem.Chargen.ToChargePositionItemCollection());
        // The charge text is built from the charges just merged into the container, so it always
        // matches what the container holds.
        positionContainer.ChargenText = ChargeHelper.ToChargenText(positionContainer.Chargen.ToChargePositionItemCollection(), true);
        positionContainer.Seriennummern.Merge(palPosItem.Seriennummern.ToSeriennummerPositionItemCollection());
        List<string> snList = new List<string>();
        // Blank serial numbers are left out of the text, but they stay in the Seriennummern list.
        positionContainer.Seriennummern.Where(s => !string.IsNullOrWhiteSpace(s.Seriennummer)).ForEach(p => snList.Add(p.Seriennummer));
        positionContainer.SeriennummernText = String.Join(";", snList);

        container.Positionen.Add(positionContainer);

        if (palPosItem.SubPositionen.Any())
        {
          palPosItem.SubPositionen.ForEach(subPosItem =>
          {
            AddVersandeinheitPositionContainer(man, container, subPosItem, positionContainer.Position);
          });
        }
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex); throw;
      }
    }


    /// <summary>
    /// The data container only decides which fields to look at, namely the names the UI sent. The
    /// values always come from the already converted versandeinheitMain. A value is copied to the
    /// target record only when it differs, and each copy sets isDirty. After the main fields, the
    /// user-defined fields and the matching positions are handled. Returns true if any of these
    /// steps changed something. Exceptions are logged and rethrown.
    /// </summary>
    internal static bool CopyValuesFromUi(Mandant man, VersandeinheitMainContainer versandeinheitMain, VersandeinheitMainDataContainer mainDataContainer, PaletteItem paletteItemZiel, PalettenManager palManager, ApplicationStateInfo errors)
    {
      bool isDirty = false;
      try
      {
        // These names are never copied by the field loop. They are keys, display-only values or
        // values handled elsewhere. They are matched ignoring case.
        List<string> fieldsSerializationException = new List<string> {
          //Sonderfälle
          "Versandeinheit", "VersandeinheitFormatiert", "Belegjahr",
          "PalIdFormatiert", "PalID",
          "VaterVersandeinheit", "VaterVersandeinheitFormatiert", "VaterBelegjahr",
          "LagerplatzKurzBez", "LagerplatzLangBez",
          "FreigabeDatum", "FreigabeStatus", "FreigabeStatusShow", "FreigabeStatusShowLong", "FreigegebenVon", "Sonderfreigabe", "Sperrgrund", "SperrgrundKommentar",
          "Lagentrenner",
          "Kunde", "KundeMatchcode", "Lieferant", "LieferantMatchcode",
          "GUID"
        };
        // State tags of the data container, which are not entity fields.
        fieldsSerializationException.AddRange(new string[] { "$uuid", "IsDeleted", "IsDirty", "IsSelected", "IsTemporarySaved" });
        var palettenUserFieldPraefix = "abaPaletten_USER_";

        foreach (string fieldName in mainDataContainer.FieldNames)
        {
          if (fieldsSerializationException.Contains(fieldName, StringComparer.OrdinalIgnoreCase)) continue;
          // These fields are skipped here only when user fields are supported, because the
          // user-field block below handles them. Otherwise they fall through to the unknown-field
          // warning.
          if (VersandeinheitMainContainer.SupportsUserFields && fieldName.StartsWith(palettenUserFieldPraefix, StringComparison.OrdinalIgnoreCase)) continue;
          // Every field whose name starts with RFID, in any case, is skipped, for example
          // RfidHeader.
          if (fieldName.StartsWith("RFID", StringComparison.OrdinalIgnoreCase)) continue;

          if (string.Equals(fieldName, "Aktiv", StringComparison.OrdinalIgnoreCase))
          {
            // The static Equals also works when one or both values are null, so a change from a
            // value to null or back is detected.
            if (!Equals(paletteItemZiel.Aktiv, versandeinheitMain.Aktiv))
            {
              paletteItemZiel.Aktiv = versandeinheitMain.Aktiv;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "Langtext", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.Langtext, versandeinheitMain.Langtext))
            {
              paletteItemZiel.Langtext = versandeinheitMain.Langtext;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "Herstellungsdatum", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.Herstellungsdatum, versandeinheitMain.Herstellungsdatum))
            {
              paletteItemZiel.Herstellungsdatum = versandeinheitMain.Herstellungsdatum;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "HergestelltVon", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.HergestelltVon, versandeinheitMain.HergestelltVon))
            {
              paletteItemZiel.HergestelltVon = versandeinheitMain.HergestelltVon;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "HergestelltVonBenutzer", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.HergestelltVonBenutzer, versandeinheitMain.HergestelltVonBenutzer))
            {
              paletteItemZiel.HergestelltVonBenutzer = versandeinheitMain.HergestelltVonBenutzer;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "LagerplatzTree", StringComparison.OrdinalIgnoreCase))
          {
            // The UI field LagerplatzTree is compared through LagerplatzID. For a pallet in stock,
            // a non-zero new location goes through PrepareUmbuchungPalette, and a new location of
            // 0 or null changes nothing. For a pallet not in stock, the new ID is assigned
            // directly, null included.
            if (!Equals(paletteItemZiel.LagerplatzID, versandeinheitMain.LagerplatzID))
            {
              // Reads the target's current IstInBestand. If the IstInBestand field comes earlier
              // in FieldNames, its new value has already been copied and decides which branch
              // runs.
              if (paletteItemZiel.IstInBestand)
              {
                if (versandeinheitMain.LagerplatzID.GetValueOrDefault() != 0)
                {
                  // Pruefung und errors.AppendError erfolgt in PrepareUmbuchung
                  palManager.PrepareUmbuchungPalette(paletteItemZiel, versandeinheitMain.LagerplatzID.GetValueOrDefault());
                  isDirty = true;
                }
              }
              else
              {
                paletteItemZiel.LagerplatzID = versandeinheitMain.LagerplatzID;
                isDirty = true;
              }
            }
          }
          else if (string.Equals(fieldName, "IstInBestand", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.IstInBestand, versandeinheitMain.IstInBestand))
            {
              paletteItemZiel.IstInBestand = versandeinheitMain.IstInBestand;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "IstGeloescht", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.IstGeloescht, versandeinheitMain.IstGeloescht))
            {
              paletteItemZiel.IstGeloescht = versandeinheitMain.IstGeloescht;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "ProdAuftragNr", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.ProdAuftragNr, versandeinheitMain.ProdAuftragNr))
            {
              paletteItemZiel.ProdAuftragNr = versandeinheitMain.ProdAuftragNr;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "MaschinenNr", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.MaschinenNr, versandeinheitMain.MaschinenNr))
            {
              paletteItemZiel.MaschinenNr = versandeinheitMain.MaschinenNr;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "SchichtId", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.SchichtID, versandeinheitMain.SchichtID))
            {
              paletteItemZiel.SchichtID = versandeinheitMain.SchichtID;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "Schichtart", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.Schichtart, versandeinheitMain.Schichtart))
            {
              paletteItemZiel.Schichtart = versandeinheitMain.Schichtart;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "Schichtnummer", StringComparison.OrdinalIgnoreCase))
          {
            if (!Equals(paletteItemZiel.Schichtnummer, versandeinheitMain.Schichtnummer))
            {
              paletteItemZiel.Schichtnummer = versandeinheitMain.Schichtnummer;
              isDirty = true;
            }
          }
          else if (string.Equals(fieldName, "Ladungstraeger", StringComparison.OrdinalIgnoreCase))
          {
            // Compares the carrier name on the record with LadungstraegerText. Example: no carrier
            // on the record and an empty text are not equal (null versus ""), so this branch runs,
            // removes nothing and still sets isDirty.
            if (!Equals(paletteItemZiel.Ladungstraeger?.Ladungstraeger, versandeinheitMain.LadungstraegerText))
            {
              if (string.IsNullOrWhiteSpace(versandeinheitMain.LadungstraegerText))
              {
                LadungstraegerItem l = paletteItemZiel.Ladungstraeger;
                // The current carrier is removed from the collection by its name.
                if (l != null)
                  paletteItemZiel.LadungstraegerCol.Remove(l.Ladungstraeger);
              }
              else
              {
                palManager.SetLadungstraeger(paletteItemZiel, versandeinheitMain.LadungstraegerText);
              }
              isDirty = true;
            }
          }
          else
          {
            // A field that has no rule here raises a debug assertion and a warning. It is not
            // copied, and processing continues with the next field.
            string warn = $"Das Feld '{fieldName}' wurde nicht übernommen.";
            System.Diagnostics.Debug.Assert(false, warn);
            errors.AppendWarning(25020, warn);
          }
        }

        // Only fields that exist on both sides are compared. A value is copied only when the two
        // differ in the way their type defines. If the comparison or copy throws, a warning is
        // added and the loop continues with the next field.
        if (VersandeinheitMainContainer.SupportsUserFields)
        {
          if (versandeinheitMain.UserDefinedFields != null && paletteItemZiel.UserDefinedFields != null)
          {
            foreach (var userDefinedFieldUi in versandeinheitMain.UserDefinedFields)
            {
              if (paletteItemZiel.UserDefinedFields.Contains(userDefinedFieldUi.Field))
              {
                var userDefinedFieldDa = paletteItemZiel.UserDefinedFields[userDefinedFieldUi.Field];

                // Two null values count as unchanged, and so do values that IsIdentical reports as
                // the same. The type switch is not reached in either case.
                if (userDefinedFieldDa.Value == null && userDefinedFieldUi.Value == null) continue;
                if (userDefinedFieldDa.IsIdentical(userDefinedFieldUi)) continue;   
                try
                {
                  switch (userDefinedFieldUi.Type)
                  {
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.Bool:
                      if (!Equals(userDefinedFieldDa.GetValue<bool>(), userDefinedFieldUi.GetValue<bool>()))
                      {
                        userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                        isDirty = true;
                      }
                      break;
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.DateTime:
                      // Dates are compared after conversion to nullable DateTime, so two values
                      // that represent the same date are not marked as changed.
                      if (!Equals(Conversion.ToNullableDateTime(userDefinedFieldDa.Value, false),
                            Conversion.ToNullableDateTime(userDefinedFieldUi.Value, false)))
                      {
                        userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                        isDirty = true;
                      }

                      break;
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.Decimal:
                      if (!Equals(userDefinedFieldDa.GetValue<decimal>(), userDefinedFieldUi.GetValue<decimal>()))
                      {
                        userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                        isDirty = true;
                      }
                      break;
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.String:
                      if (!string.Equals(userDefinedFieldDa.GetString(), userDefinedFieldUi.GetString()))
                      {
                        userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                        isDirty = true;
                      }
                      break;
                    // Any other type is compared by its string form, converted with the flag set
                    // to true.
                    default:
                      {
                        //Generic                      
                        if (!string.Equals(ConversionHelper.ToString(userDefinedFieldDa.Value, true), ConversionHelper.ToString(userDefinedFieldUi.Value, true)))
                        {
                          userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                          isDirty = true;
                        }
                        break;
                      }
                  }
                }
                catch (Exception ex)
                {
                  var warn = $"Das Benutzerfeld '{userDefinedFieldUi.Field}' wurde nicht übernommen. {ex.Message}";
                  System.Diagnostics.Debug.Assert(false, warn);
                  errors.AppendWarning(25020, warn);
                }
              }
            }
          }
        }

        // A position is handled only when both the data container and the target record have one
        // with the same CollectionKey. Positions missing on either side are skipped, so this loop
        // neither adds nor removes positions.
        foreach (var posContainer in versandeinheitMain.Positionen)
        {
          string posKey = posContainer.CollectionKey;
          string keyField = "CollectionKey";
          // The key is read from the CollectionKey field of each position data container and
          // converted with Conversion.ToString before comparison.
          VersandeinheitPositionDataContainer dcPos = mainDataContainer.Positionen.FirstOrDefault(p => p.ContainsField(keyField) && posKey == Conversion.ToString(p[keyField], false));
          PalettePosItem palPos = paletteItemZiel.Positionen.FirstOrDefault(p => p.CollectionKey == posKey);
          if (dcPos != null && palPos != null)
          {
            if (CopyValuesFromUiPalPos(man, posContainer, dcPos, palPos, palManager, errors))
              isDirty = true;
          }
        }

        return isDirty;
      }


      catch (Exception ex) { TraceLog.LogException(ex); throw; }
    }

    /// <summary>
    /// Handles one position like CopyValuesFromUi. The only quantity fields that are copied are
    /// MengeHandelseinheiten and MengeVerbrauchereinheiten. Both are turned into a new base
    /// quantity through the record's MengenCalculator. Other fields whose names start with Menge
    /// are skipped silently. User fields, charges and serial numbers follow in that order.
    /// </summary>
    private static bool CopyValuesFromUiPalPos(Mandant man, VersandeinheitPositionContainer positionContainer,
      VersandeinheitPositionDataContainer positionDataContainer, PalettePosItem palettePosItemZiel, PalettenManager palManager,
      ApplicationStateInfo errors)
    {
      var isDirty = false;
      try
      {
        // Keys, article data, derived quantities and display texts, which the position loop never
        // copies. They are matched ignoring case.
        List<string> fieldsSerializationException = new List<string>
          {
            "CollectionKey", "Versandeinheit", "Belegjahr", "StID", "ReferenzStID",
            "Position", "TmpDialogData",
            "Artikelnummer", "ArtikelnummerShow", "AuspraegungID", "AuspraegungText", "Bezeichnung1", "Bezeichnung2",
            "MengeBasis",
            "MengeartHandelseinheit", "MengeneinheitHandelseinheiten", "MengeHandelseinheitNks",
            "MengeartVerbrauchereinheit", "MengeneinheitVerbrauchereinheiten", "MengeVerbrauchereinheitNks",
            "MengeVerbrauchereinheitenJeHandelseinheit", "MengeneinheitVerbrauchereinheitenJeHandelseinheit",
            "MitChargen", "MitSeriennummern", "ChargenText", "SeriennummernText",
          };
        fieldsSerializationException.AddRange(new string[] { "$uuid", "IsDeleted", "IsDirty", "IsSelected", "IsTemporarySaved" });
        var palettenUserFieldPraefix = "abaPalettenPos_USER_";

        foreach (string fieldName in positionDataContainer.FieldNames)
        {
          if (fieldsSerializationException.Contains(fieldName, StringComparer.OrdinalIgnoreCase)) continue;
          if (VersandeinheitPositionContainer.SupportsUserFields && fieldName.StartsWith(palettenUserFieldPraefix, StringComparison.OrdinalIgnoreCase)) continue;

          if (string.Equals(fieldName, "MengeHandelseinheiten", StringComparison.OrdinalIgnoreCase) || string.Equals(fieldName, "MengeVerbrauchereinheiten", StringComparison.OrdinalIgnoreCase))
          {
            // Both quantities are compared whichever field triggered the check. Example: the field
            // MengeHandelseinheiten was sent but only the consumer quantity differs, and the base
            // quantity is still recomputed from the trade quantity.
            if (!Equals(palettePosItemZiel.MengeHandelseinheiten, positionContainer.MengeHandelseinheiten) ||
                !Equals(palettePosItemZiel.MengeVerbrauchereinheiten, positionContainer.MengeVerbrauchereinheiten))
            {
              string warning = $"Menge ändern wird derzeit nicht im Tracking unterstützt. (Feld '{fieldName}')";
              // The tracking warning is added before the calculator is checked, so it also appears
              // when the change then fails.
              errors.AppendWarning(25020, warning);

              var calculator = palettePosItemZiel.MengenCalculator;
              // Without a calculator an error is recorded and this field is skipped. isDirty is
              // not set for it.
              if (calculator == null)
              {
                string error = $"Menge ändern fehlgeschlagen. MengenCalculator ist Null. (Feld '{fieldName}')";
                errors.AppendError(25020, error);
                continue;
              }

              // When both fields arrive and differ, each one recomputes and sets the quantity in
              // turn. The one that comes later in FieldNames decides the final base quantity.
              decimal? mengeBasis = null;
              if (string.Equals(fieldName, "MengeHandelseinheiten", StringComparison.OrdinalIgnoreCase))
              {
                mengeBasis = calculator.GetMengeBasis(positionContainer.MengeHandelseinheiten.GetValueOrDefault(), palettePosItemZiel.MengeartHandelseinheit.GetValueOrDefault(), false);
              }
              else if (string.Equals(fieldName, "MengeVerbrauchereinheiten", StringComparison.OrdinalIgnoreCase))
              {
                mengeBasis = calculator.GetMengeBasis4Verbraucher(positionContainer.MengeVerbrauchereinheiten.GetValueOrDefault());
              }

              // A quantity item is taken from the current record. Only its base quantity is
              // replaced, and SetMenge writes it back. A null result from the calculator becomes
              // 0.
              MengePositionItem menge = palettePosItemZiel.ToMengePosition();
              menge.MengeBasis = mengeBasis.GetValueOrDefault();

              palettePosItemZiel.SetMenge(menge);
              isDirty = true;
            }
          }
          else if (fieldName.StartsWith("Menge", StringComparison.OrdinalIgnoreCase)) continue;  //alle anderen Mengen-Felder
          else
          {
            string warn = $"Das Feld '{fieldName}' wurde nicht übernommen.";
            System.Diagnostics.Debug.Assert(false, warn);
            errors.AppendWarning(25020, warn);
          }
        }

        // Works like the user-field comparison of the main record, but on the position's fields,
        // and reports problems as warnings.
        if (VersandeinheitPositionContainer.SupportsUserFields)
        {
          if (positionContainer.UserDefinedFields != null && palettePosItemZiel.UserDefinedFields != null)
          {
            foreach (var userDefinedFieldUi in positionContainer.UserDefinedFields)
            {
              if (palettePosItemZiel.UserDefinedFields.Contains(userDefinedFieldUi.Field))
              {
                var userDefinedFieldDa = palettePosItemZiel.UserDefinedFields[userDefinedFieldUi.Field];

                if (userDefinedFieldDa.Value == null && userDefinedFieldUi.Value == null) continue;
                if (userDefinedFieldDa.IsIdentical(userDefinedFieldUi)) continue;
                try
                {
                  switch (userDefinedFieldUi.Type)
                  {
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.Bool:
                      if (!Equals(userDefinedFieldDa.GetValue<bool>(), userDefinedFieldUi.GetValue<bool>()))
                      {
                        userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                        isDirty = true;
                      }
                      break;
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.DateTime:
                      if (!Equals(Conversion.ToNullableDateTime(userDefinedFieldDa.Value, false),
                            Conversion.ToNullableDateTime(userDefinedFieldUi.Value, false)))
                      {
                        userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                        isDirty = true;
                      }

                      break;
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.Decimal:
                      if (!Equals(userDefinedFieldDa.GetValue<decimal>(), userDefinedFieldUi.GetValue<decimal>()))
                      {
                        userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                        isDirty = true;
                      }
                      break;
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.String:
                      if (!string.Equals(userDefinedFieldDa.GetString(), userDefinedFieldUi.GetString()))
                      {
                        userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                        isDirty = true;
                      }
                      break;
                    default:
                      {
                        //Generic                      
                        if (!string.Equals(ConversionHelper.ToString(userDefinedFieldDa.Value, true), ConversionHelper.ToString(userDefinedFieldUi.Value, true)))
                        {
                          userDefinedFieldDa.Value = userDefinedFieldUi.Value;
                          isDirty = true;
                        }
                        break;
                      }
                  }
                }
                catch (Exception ex)
                {
                  var warn = $"Das Benutzerfeld '{userDefinedFieldUi.Field}' wurde nicht übernommen. {ex.Message}";
                  System.Diagnostics.Debug.Assert(false, warn);
                  errors.AppendWarning(25020, warn);
                }
              }
            }
          }
        }

        if (CopyValuesFromUiPalPosCh(positionContainer, positionDataContainer, palettePosItemZiel))   //Positions-Chargen stecken in position[0].Menge.Chargen (MengePositionItem)
        {
          isDirty = true;
        }
        return isDirty;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }
    /// <summary>
    /// A change to the charges is detected when the data container has deleted charge rows or the
    /// charge texts differ, ignoring case. A change to the serial numbers is detected when there
    /// are deleted serial rows or the joined serial lists differ, with case and order both
    /// significant. Example: "A;B" against "B;A" counts as a change. All detected changes go back
    /// in a single SetMenge call.
    /// </summary>
    private static bool CopyValuesFromUiPalPosCh(VersandeinheitPositionContainer positionContainer, VersandeinheitPositionDataContainer positionDataContainer, PalettePosItem palettePosItemZiel)
    {
      var isDirty = false;
      bool mittelsDataContainerNachPruefen_ChangeChargen = false;
      bool mittelsDataContainerNachPruefen_ChangeSeriennummern = false;
      try
      {
        // A deleted row counts as a change even when the remaining charges would produce the same
        // text.
        if (HatGeloeschteChargen(positionDataContainer)) mittelsDataContainerNachPruefen_ChangeChargen = true;
        if (!mittelsDataContainerNachPruefen_ChangeChargen)
        {
          var paletteChargenDb = palettePosItemZiel.Chargen.ToChargenText(false, false);
          var paletteChargenUi = positionContainer.Chargen.ToChargenText(false, false);
          // Compared with the invariant culture and ignoring case, so a change only in letter case
          // is not detected for charges.
          if (!String.Equals(paletteChargenDb, paletteChargenUi, StringComparison.InvariantCultureIgnoreCase)) mittelsDataContainerNachPruefen_ChangeChargen = true;
        }

        if (HatGeloeschteSeriennummern(positionDataContainer)) mittelsDataContainerNachPruefen_ChangeSeriennummern = true;
        if (!mittelsDataContainerNachPruefen_ChangeSeriennummern)
        {
          List<string> snListDb = new List<string>();
          foreach (PalettePosSerienNummerItem snDb in palettePosItemZiel.Seriennummern) snListDb.Add(snDb.Seriennummer);
          string paletteSeriennummernDb = String.Join(";", snListDb);

          List<string> snListUi = new List<string>();
          foreach (PalettePosSerienNummerItem snUi in positionContainer.Seriennummern) snListUi.Add(snUi.Seriennummer);
          string paletteSeriennummernUi = String.Join(";", snListUi);

          // Unlike the charge text, this comparison is case-sensitive, and a different order also
          // counts as a change.
          if (!String.Equals(paletteSeriennummernDb, paletteSeriennummernUi, StringComparison.InvariantCulture)) mittelsDataContainerNachPruefen_ChangeSeriennummern = true;
        }

        if (mittelsDataContainerNachPruefen_ChangeChargen | mittelsDataContainerNachPruefen_ChangeSeriennummern)
        {
          // Starts from the record's current quantities, so a list that did not change is written
          // back as it was.
          MengePositionItem menge = palettePosItemZiel.ToMengePosition();
          if (mittelsDataContainerNachPruefen_ChangeChargen)
          {
            // The changed list is cleared first and then filled from the UI. Deleted entries
            // disappear, and edited ones replace the old ones.
            menge.Chargen.Clear();
            menge.Chargen.Merge(positionContainer.Chargen.ToChargePositionItemCollection());
          }
          if (mittelsDataContainerNachPruefen_ChangeSeriennummern)
          {
            menge.Seriennummern.Clear();
            menge.Seriennummern.Merge(positionContainer.Seriennummern.ToSeriennummerPositionItemCollection());
          }

          palettePosItemZiel.SetMenge(menge); //Chargen setzen, z.B. Charge löschen, Charge ändern
        }
        // isDirty is true exactly when one of the two lists was rewritten.
        if (mittelsDataContainerNachPruefen_ChangeChargen | mittelsDataContainerNachPruefen_ChangeSeriennummern)
        {
          isDirty = true;
        }

        return isDirty;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }

    /// <summary>
    /// Looks at row states in the data container, not at the entity, because deleted rows can be
    /// missing from the entity lists.
    /// </summary>
    private static bool HatGeloeschteChargen(VersandeinheitPositionDataContainer dto)
    {
      return dto.Chargen.Any(dtoSub => dtoSub.State == Renlarex.Core.Data.DataContainerState.Deleted);
    }

    /// <summary>
    /// Same as for charges: a serial-number row marked Deleted in the data container counts as a
    /// change.
    /// </summary>
    private static bool HatGeloeschteSeriennummern(VersandeinheitPositionDataContainer dto)
    {
      return dto.Seriennummern.Any(dtoSub => dtoSub.State == Renlarex.Core.Data.DataContainerState.Deleted);
    }

    /// <summary>
    /// Builds the dialog object from a position. After the property copy, the charge and serial
    /// lists are rebuilt, and each list is filled only when MitChargen or MitSeriennummern is set.
    /// Otherwise the list stays empty even if the position has entries. Charges carry only Charge
    /// and Menge, and serial numbers only Seriennummer. Both JSON fields are cleared, so a snapshot
    /// taken from the result carries no earlier snapshot.
    /// </summary>
    internal static VersandeinheitMengenPosition PositionContainerToMengenPosition(Renlarex.OfficeLine.Engine.Mandant man, VersandeinheitPositionContainer positionContainer)
    {
      VersandeinheitMengenPosition mengenPosition = new VersandeinheitMengenPosition(man);

      ReflectionHelper.CopyProperties(positionContainer, mengenPosition);
      //copy chargen und seriennummern als eigene Objekte

      mengenPosition.Chargen.Clear();
      if (positionContainer.MitChargen)
      {
        positionContainer.Chargen.ForEach(c => mengenPosition.Chargen.Add(
          new VersandeinheitMengenPositionCharge(man)
          {
            Charge = c.Charge,
            Menge = c.Menge
          }));
      }

      mengenPosition.Seriennummern.Clear();
      if (positionContainer.MitSeriennummern)
      {
        positionContainer.Seriennummern.ForEach(s => mengenPosition.Seriennummern.Add(
          new VersandeinheitMengenPositionSeriennummer(man)
          {
            Seriennummer = s.Seriennummer
          }));
      }

      mengenPosition.MengenPositionJson = null;
      mengenPosition.MengenPositionJsonResult = null;

      return mengenPosition;
    }

    /// <summary>
    /// Reverse of PositionContainerToMengenPosition. After the property copy, both lists are
    /// rebuilt from the dialog object and filled only when its flags are set. Each new item gets
    /// the mandant id and the Versandeinheit, Belegjahr and StID values that the position container
    /// holds after the copy.
    /// </summary>
    internal static void PositionContainerFillFromMengenPosition(Renlarex.OfficeLine.Engine.Mandant man, VersandeinheitPositionContainer positionContainer, VersandeinheitMengenPosition mengenPosition)
    {
      ReflectionHelper.CopyProperties(mengenPosition, positionContainer);
      //copy chargen und seriennummern als eigene Objekte
      positionContainer.Chargen.Clear();
      if (mengenPosition.MitChargen)
      {
        mengenPosition.Chargen.ForEach(c => positionContainer.Chargen.Add(new PalettePosChargeItem()
        {
          Charge = c.Charge,
          Menge = c.Menge,
          Mandant = man.Id,
          Versandeinheit = positionContainer.Versandeinheit,
          Belegjahr = positionContainer.Belegjahr,
          StID = positionContainer.StID
        }));
      }

      // The list is cleared whatever the flag says, so a dialog with MitSeriennummern off leaves
      // the position with no serial numbers.
      positionContainer.Seriennummern.Clear();
      if (mengenPosition.MitSeriennummern)
      {
        mengenPosition.Seriennummern.ForEach(s => positionContainer.Seriennummern.Add(new PalettePosSerienNummerItem()
        {
          Seriennummer = s.Seriennummer,
          Mandant = man.Id,
          Versandeinheit = positionContainer.Versandeinheit,
          Belegjahr = positionContainer.Belegjahr,
          StID = positionContainer.StID
        }));
      }
    }
  }
}
