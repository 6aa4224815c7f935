/*
 * Builds the field-representation data (disabled, hidden and read-only field names plus optional
 * tags) for a Versandeinheit data container and each of its child grid rows, and stores it on
 * every data container. SetRepresentationInformation is the only public entry point: it settles
 * the dirty tags from the caller's arguments and the BO's bag, builds the main container's
 * information, and then walks four child collections (Positionen, ReferenzenEk/Vk,
 * KommissionierungIn/Out). Each child data container is paired with its BO item through the bag
 * value "$uuid". For every container, a Get… method runs three times, once per mode. Each run
 * calls a CheckFields… method, which picks the field names, appends grid child fields through
 * RepresentationHelper and returns them joined as one separated string. The three static Test
 * flags are shared by all calls and add sample field names to their mode.
 */
using Renlarex.Shared.SData.Syndication;
using Renlarex.Shared.SData;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using TraceLog = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Versandeinheiten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers;
using belnetor.Sage100.RealTimeData.Helper;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
  public static class VersandeinheitMainRepresentationHelper
  {
    /// <summary>
    /// Public, static and mutable, so the value is shared by every call in the process; when true,
    /// each CheckFields method adds its two sample field names to the Hidden list.
    /// </summary>
    public static bool TestHiddenFields = false;

    /// <summary>
    /// When true, each CheckFields method adds its two sample field names to the ReadOnly list, on
    /// top of the fixed read-only names that are added anyway.
    /// </summary>
    public static bool TestReadonlyFields = false;

    /// <summary>
    /// When true, each CheckFields method adds its two sample field names to the Disabled list;
    /// otherwise the Disabled lists built here stay empty apart from grid child fields.
    /// </summary>
    public static bool TestDisabledFields = false;

    /// <summary>
    /// Gridrepräsentation für Versandeinheit
    /// </summary>
    /// <param name="VersandeinheitMainContainer versandeinheitMainItem">Versandeinheit-BO-Container</param>
    /// <param name="VersandeinheitMainDataContainer dataContainer">Versandeinheit-DO-Container</param>
    /// <param name="bool? clearOldMessages">Alte Fehlermeldungen löschen</param>
    /// <param name="bool? setDirtyTag">IsDirty</param>
    /// <param name="bool? resetDirtyTag">IsNotDirty</param>
    public static void SetRepresentationInformation(VersandeinheitMainContainer versandeinheitMainItem, VersandeinheitMainDataContainer dataContainer, bool? clearOldMessages = null, bool? setDirtyTag = null, bool? resetDirtyTag = null)
    {
      // Addiditonal tags
      IList<string> additionalTags = new List<string>();

      // Überprüfen, ob für das BO IsDirty gesetzt werden soll
      if (versandeinheitMainItem != null)
      {
        // Bag values only fill in arguments the caller left null, so an explicit false argument
        // overrides a true bag entry; e.g. setDirtyTag=false with bag "SetDirtyTrue"=true keeps
        // false.
        if (versandeinheitMainItem.Bag.ExistParameter("SetDirtyTrue") && versandeinheitMainItem.Bag.ShortValues["SetDirtyTrue"].ToBoolean())
        {
          if (!setDirtyTag.HasValue) setDirtyTag = true;
        }

        // Same rule for the reset flag: the bag "SetDirtyFalse" entry is consulted only when
        // resetDirtyTag was not passed.
        if (versandeinheitMainItem.Bag.ExistParameter("SetDirtyFalse") && versandeinheitMainItem.Bag.ShortValues["SetDirtyFalse"].ToBoolean())
        {
          if (!resetDirtyTag.HasValue) resetDirtyTag = true;
        }
      }

      // Any exception raised while building or setting the representation is logged and then
      // rethrown unchanged, so callers still see the failure.
      try
      {
        string disabledFields = "";
        string hiddenFields = "";
        string readOnlyFields = "";

        // One call per mode, each returning a separated string of field names; a mode whose result
        // is null or empty adds nothing to the builder below.
        disabledFields = GetDisabledHiddenReadOnlyFieldsVersandeinheit(versandeinheitMainItem, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);

        hiddenFields = GetDisabledHiddenReadOnlyFieldsVersandeinheit(versandeinheitMainItem, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);

        readOnlyFields = GetDisabledHiddenReadOnlyFieldsVersandeinheit(versandeinheitMainItem, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

        // A fresh builder per container, so information from one container never carries over into
        // another.
        RepresentationInformationBuilder repInfoBuilder = new RepresentationInformationBuilder();

        if (!string.IsNullOrEmpty(disabledFields))
          repInfoBuilder.AddDisabledFields(disabledFields);

        if (!string.IsNullOrEmpty(hiddenFields))
          repInfoBuilder.AddHiddenFields(hiddenFields);

        if (!string.IsNullOrEmpty(readOnlyFields))
          repInfoBuilder.AddReadOnlyFields(readOnlyFields);

        // alte Fehlermeldungen entfernen
        if (clearOldMessages.HasValue && clearOldMessages.Value)
        {
          // ClearOldMessages is added only on an explicit true argument; the BO bag is not
          // consulted for it.
          additionalTags.Add("ClearOldMessages");
        }

        // Tags fürs BO holen
        if (setDirtyTag.HasValue && setDirtyTag.Value)
        {
          // Setting wins over resetting: if both flags end up true (e.g. bag holds both
          // "SetDirtyTrue" and "SetDirtyFalse" as true and no arguments were given), only
          // "SetDirtyTrue" is added.
          additionalTags.Add("SetDirtyTrue");
        }
        else if (resetDirtyTag.HasValue && resetDirtyTag.Value)
        {
          additionalTags.Add("SetDirtyFalse");
        }

        // RepresentationInformation setzen
        if (additionalTags.Any())
        {
          // Tags are joined into one separated string, e.g. ["ClearOldMessages","SetDirtyTrue"]
          // becomes a single value passed once to AddTags.
          string newTagsValue = HelperFunctions.CreateSeparetedString(additionalTags);
          if (!string.IsNullOrEmpty(newTagsValue))
            repInfoBuilder.AddTags(newTagsValue);
        }

        // The main container is updated before the BO null check, so a null BO still yields
        // main-level field lists, but with no dirty tags and no child processing.
        dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());


        if (versandeinheitMainItem == null) return;
        // Child collections are handled only after the main container; each helper does nothing if
        // either its BO list or its data container set is null.
        SetRepresentationInformationVersandeinheitPosition(versandeinheitMainItem.Positionen, dataContainer.Positionen);
        // The bool picks the child name used for grid child fields, "ReferenzenEK" for true and
        // "ReferenzenVK" for false, and the verbose log text; the field names are the same for
        // both.
        SetRepresentationInformationVersandeinheitReferenzEkVk(versandeinheitMainItem.ReferenzenEk, dataContainer.ReferenzenEk, true);
        SetRepresentationInformationVersandeinheitReferenzEkVk(versandeinheitMainItem.ReferenzenVk, dataContainer.ReferenzenVk, false);
        // The bool picks "KommissionierungIn" or "KommissionierungOut" as the child name and the
        // log text; the field names are the same for both.
        SetRepresentationInformationVersandeinheitKommissionierungInOut(versandeinheitMainItem.KommissionierungIn, dataContainer.KommissionierungIn, true);
        SetRepresentationInformationVersandeinheitKommissionierungInOut(versandeinheitMainItem.KommissionierungOut, dataContainer.KommissionierungOut, false);

      }
      catch (Exception ex)
      {
        // Logged before rethrowing; the bare throw keeps the original stack trace.
        TraceLog.LogException(ex);

        throw;

      }
    }

    /// <summary>
    /// Gridrepräsentation für VersandeinheitPosition
    /// </summary>
    /// <param name="IList<VersandeinheitPositionContainer> items">Versandeit-BO-Items</param>
    /// <param name="DataContainerSet<VersandeinheitPositionDataContainer> dcSet">Versandeinheit-DO-Set</param>
    static void SetRepresentationInformationVersandeinheitPosition(IList<VersandeinheitPositionContainer> items, DataContainerSet<VersandeinheitPositionDataContainer> dcSet)
    {
      // Iterates over the data containers, not the BO items, so only rows present in the set are
      // updated; BO items without a matching row are ignored.
      if (items != null && dcSet != null)
      {
        foreach (var dc in dcSet)
        {
          // Pairs a row with the first BO item whose bag "$uuid" equals the row's UuidValue; items
          // without a bag or without "$uuid" never match, and with duplicate uuids the first item
          // wins. Each row scans the whole list.
          var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
          if (item != null)
          {
            // Rows with no matching item keep whatever representation information they already
            // had.
            SetRepresentationInformationVersandeinheitPosition(item, dc);
          }
        }
      }
    }

    /// <summary>
    /// Gridrepräsentation für VersandeinheitPosition
    /// </summary>
    /// <param name="VersandeinheitPositionContainer item">Versandeinheit-BO</param>
    /// <param name="VersandeinheitPositionDataContainer dataContainer">Versandeinheit-DO</param>
    static void SetRepresentationInformationVersandeinheitPosition(VersandeinheitPositionContainer item, VersandeinheitPositionDataContainer dataContainer)
    {
      // A null item leaves the data container unchanged.
      if (item == null) return;

      // Same three-mode pattern as the main container, but no tags are added at row level.
      string disabledFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitPosition(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
      string hiddenFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitPosition(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
      string readOnlyFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitPosition(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);


      RepresentationInformationBuilder repInfoBuilder = new RepresentationInformationBuilder();

      if (!string.IsNullOrEmpty(disabledFields))
        repInfoBuilder.AddDisabledFields(disabledFields);

      if (!string.IsNullOrEmpty(hiddenFields))
        repInfoBuilder.AddHiddenFields(hiddenFields);

      if (!string.IsNullOrEmpty(readOnlyFields))
        repInfoBuilder.AddReadOnlyFields(readOnlyFields);

      // Stores the built information on this single position row.
      dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());

    }


    /// <summary>
    /// Gridrepräsentation für  VersandeinheitReferenzenEk, VersandeinheitReferenzenVk
    /// </summary>
    /// <param name="IList<VersandeinheitReferenzenEkVkItem> items">Versandeit-BO-Items</param>
    /// <param name="DataContainerSet<VersandeinheitReferenzenEkVkDataContainer> dcSet">Versandeinheit-DO-Set</param>
    /// <param name="bool ek">EK-Modus übergeben</param>
    static void SetRepresentationInformationVersandeinheitReferenzEkVk(IList<VersandeinheitReferenzenEkVkItem> items, DataContainerSet<VersandeinheitReferenzenEkVkDataContainer> dcSet, bool ek)
    {
      // Same uuid matching as for positions; ek is passed through to every row of the set.
      if (items != null && dcSet != null)
      {
        foreach (var dc in dcSet)
        {
          // Matches on the bag "$uuid" string against the row's UuidValue; the first match wins.
          var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
          if (item != null)
          {
            SetRepresentationInformationVersandeinheitReferenzEkVk(item, dc, ek);
          }
        }
      }
    }


    /// <summary>
    /// Gridrepräsentation für VersandeinheitReferenzenEkVk
    /// </summary>
    /// <param name="VersandeinheitReferenzenEkVkItem item">Versandeinheit-BO</param>
    /// <param name="VersandeinheitReferenzenEkVkDataContainer dataContainer">Versandeinheit-DO</param>
    /// <param name="bool ek">EK-Modus übergeben</param>
    static void SetRepresentationInformationVersandeinheitReferenzEkVk(VersandeinheitReferenzenEkVkItem item, VersandeinheitReferenzenEkVkDataContainer dataContainer, bool ek)
    {
      // A null item leaves the data container unchanged.
      if (item == null) return;

      // ek only selects the child name and the log text further down; the set of field names does
      // not depend on it.
      string disabledFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitReferenzEk(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled, ek);
      string hiddenFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitReferenzEk(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden, ek);
      string readOnlyFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitReferenzEk(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly, ek);


      RepresentationInformationBuilder repInfoBuilder = new RepresentationInformationBuilder();

      if (!string.IsNullOrEmpty(disabledFields))
        repInfoBuilder.AddDisabledFields(disabledFields);

      if (!string.IsNullOrEmpty(hiddenFields))
        repInfoBuilder.AddHiddenFields(hiddenFields);

      if (!string.IsNullOrEmpty(readOnlyFields))
        repInfoBuilder.AddReadOnlyFields(readOnlyFields);

      // Stores the built information on this single reference row.
      dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());

    }


    /// <summary>
    /// Gridrepräsentation für Versandeinheit
    /// </summary>
    /// <param name="IList<VersandeinheitKommissionierungInOutItem> items">Versandeit-BO-Items</param>
    /// <param name="DataContainerSet<VersandeinheitKommissionierungInOutDataContainer> dcSet">Versandeinheit-DO-Set</param>
    /// <param name="bool kommissionierungIn">KommissionierungIn-Modus übergeben</param>
    static void SetRepresentationInformationVersandeinheitKommissionierungInOut(IList<VersandeinheitKommissionierungInOutItem> items, DataContainerSet<VersandeinheitKommissionierungInOutDataContainer> dcSet, bool kommissionierungIn)
    {
      // Same uuid matching as for positions; kommissionierungIn is passed through to every row of
      // the set.
      if (items != null && dcSet != null)
      {
        foreach (var dc in dcSet)
        {
          // Matches on the bag "$uuid" string against the row's UuidValue; the first match wins.
          var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
          if (item != null)
          {
            SetRepresentationInformationVersandeinheitKommissionierungInOut(item, dc, kommissionierungIn);
          }
        }
      }
    }


    /// <summary>
    /// Gridrepräsentation für Versandeinheit
    /// </summary>
    /// <param name="VersandeinheitKommissionierungInOutItem item">Versandeinheit-BO</param>
    /// <param name="VersandeinheitKommissionierungInOutDataContainer dataContainer">Versandeinheit-DO</param>
    /// <param name="bool kommissionierungIn">KommissionierungIn-Modus übergeben</param>
    static void SetRepresentationInformationVersandeinheitKommissionierungInOut(VersandeinheitKommissionierungInOutItem item, VersandeinheitKommissionierungInOutDataContainer dataContainer, bool kommissionierungIn)
    {
      // A null item leaves the data container unchanged.
      if (item == null) return;

      // kommissionierungIn only selects the child name and the log text further down; the field
      // names do not depend on it.
      string disabledFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitKommissionierungInOut(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled, kommissionierungIn);
      string hiddenFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitKommissionierungInOut(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden, kommissionierungIn);
      string readOnlyFields = GetDisabledHiddenReadOnlyFieldsVersandeinheitKommissionierungInOut(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly, kommissionierungIn);


      RepresentationInformationBuilder repInfoBuilder = new RepresentationInformationBuilder();

      if (!string.IsNullOrEmpty(disabledFields))
        repInfoBuilder.AddDisabledFields(disabledFields);

      if (!string.IsNullOrEmpty(hiddenFields))
        repInfoBuilder.AddHiddenFields(hiddenFields);

      if (!string.IsNullOrEmpty(readOnlyFields))
        repInfoBuilder.AddReadOnlyFields(readOnlyFields);

      // Stores the built information on this single picking row.
      dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());

    }






    // Main Fields
    static string GetDisabledHiddenReadOnlyFieldsVersandeinheit(VersandeinheitMainContainer item, VersandeinheitMainDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
    {
      List<string> disabledFields = new List<string>();

      // The main level uses an empty child name when grid child fields are appended.
      string dtoChildName = "";

      // The list holds names for whichever mode was passed, not only disabled fields, despite the
      // variable name.
      disabledFields.AddRange(CheckFieldsRepesentationVersandeinheit(item, dc, dtoChildName, representationMode));

      // Joins the collected names into one separated string for the builder.
      return HelperFunctions.CreateSeparetedString(disabledFields);
    }

    static string GetDisabledHiddenReadOnlyFieldsVersandeinheitPosition(VersandeinheitPositionContainer item, VersandeinheitPositionDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
    {
      List<string> disabledFields = new List<string>();

      // Child name under which position rows are known for grid child fields.
      string dtoChildName = "Positionen";

      disabledFields.AddRange(CheckFieldsRepesentationVersandeinheitPosition(item, dc, dtoChildName, representationMode));

      return HelperFunctions.CreateSeparetedString(disabledFields);
    }


    static string GetDisabledHiddenReadOnlyFieldsVersandeinheitReferenzEk(VersandeinheitReferenzenEkVkItem item, VersandeinheitReferenzenEkVkDataContainer dc, RepresentationHelper.FieldRepresentations representationMode, bool ek)
    {
      List<string> disabledFields = new List<string>();

      // Example: ek=true gives "ReferenzenEK", ek=false gives "ReferenzenVK".
      string dtoChildName = ek ? "ReferenzenEK" : "ReferenzenVK";

      disabledFields.AddRange(CheckFieldsRepesentationVersandeinheitReferenzEkVk(item, dc, dtoChildName, representationMode, ek));

      return HelperFunctions.CreateSeparetedString(disabledFields);
    }

    static string GetDisabledHiddenReadOnlyFieldsVersandeinheitKommissionierungInOut(VersandeinheitKommissionierungInOutItem item, VersandeinheitKommissionierungInOutDataContainer dc, RepresentationHelper.FieldRepresentations representationMode, bool kommissionierungIn)
    {
      List<string> disabledFields = new List<string>();

      // Example: kommissionierungIn=true gives "KommissionierungIn", false gives
      // "KommissionierungOut".
      string dtoChildName = kommissionierungIn ? "KommissionierungIn" : "KommissionierungOut";

      disabledFields.AddRange(CheckFieldsRepesentationVersandeinheitKommissionierungInOut(item, dc, dtoChildName, representationMode, kommissionierungIn));

      return HelperFunctions.CreateSeparetedString(disabledFields);
    }



    /// <summary>
    /// item is not read here; the result depends only on the mode, the static Test flags and what
    /// AddGridChildFields returns for dc.
    /// </summary>
    static IList<string> CheckFieldsRepesentationVersandeinheit(VersandeinheitMainContainer item, VersandeinheitMainDataContainer dc, string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
    {
      List<string> disabledFields = new List<string>();

      // NotModified returns at once with an empty list, before grid child fields are added.
      if (representationMode == RepresentationHelper.FieldRepresentations.NotModified) return disabledFields;

      switch (representationMode)
      {
        // Disabled and Hidden lists here contain only the sample names, and only when the matching
        // Test flag is set.
        case RepresentationHelper.FieldRepresentations.Disabled:
          if (TestDisabledFields)
          {
            disabledFields.Add("Versandeinheit");
            disabledFields.Add("VersandeinheitFormatiert");
          }
          break;

        case RepresentationHelper.FieldRepresentations.Hidden:
          if (TestHiddenFields)
          {
            disabledFields.Add("Versandeinheit");
            disabledFields.Add("VersandeinheitFormatiert");
          }
          break;

        // ReadOnly adds the fixed key, status, storage and partner fields below in every case; the
        // Test flag only adds the two sample names in front.
        case RepresentationHelper.FieldRepresentations.ReadOnly:
          if (TestReadonlyFields)
          {
            disabledFields.Add("Versandeinheit");
            disabledFields.Add("VersandeinheitFormatiert");
          }

          // Fixed read-only fields of the main record, added for every call in ReadOnly mode.
          disabledFields.Add("Versandeinheit");
          disabledFields.Add("VersandeinheitFormatiert");
          disabledFields.Add("Belegjahr");
          disabledFields.Add("PalID");
          disabledFields.Add("PalIdFormatiert");
          disabledFields.Add("VaterVersandeinheit");
          disabledFields.Add("VaterVersandeinheitFormatiert");
          disabledFields.Add("VaterBelegjahr");
          disabledFields.Add("LagerplatzKurzBez");
          disabledFields.Add("LagerplatzLangBez");
          disabledFields.Add("FreigabeDatum");
          disabledFields.Add("FreigabeStatus");
          disabledFields.Add("FreigabeStatusShow");
          disabledFields.Add("FreigabeStatusShowLong");
          disabledFields.Add("FreigegebenVon");
          disabledFields.Add("Sonderfreigabe");
          disabledFields.Add("Sperrgrund");
          disabledFields.Add("SperrgrundKommentar");
          disabledFields.Add("Lagentrenner");
          disabledFields.Add("Kunde");
          disabledFields.Add("KundeMatchcode");
          disabledFields.Add("Lieferant");
          disabledFields.Add("LieferantMatchcode");
          break;
      }


      // Passes the names collected so far to AddGridChildFields and appends whatever it returns,
      // so the returned list may extend beyond the names written here.
      disabledFields.AddRange(RepresentationHelper.AddGridChildFields(disabledFields, dc, dtoChildName));

      return disabledFields;
    }


    /// <summary>
    /// Unlike the other CheckFields methods, this one reads item, for the consumer-unit check and
    /// the user-defined fields.
    /// </summary>
    static IList<string> CheckFieldsRepesentationVersandeinheitPosition(VersandeinheitPositionContainer item, VersandeinheitPositionDataContainer dc, string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
    {
      List<string> disabledFields = new List<string>();

      // NotModified returns an empty list before any item access or grid child fields.
      if (representationMode == RepresentationHelper.FieldRepresentations.NotModified) return disabledFields;

      switch (representationMode)
      {
        case RepresentationHelper.FieldRepresentations.Disabled:
          if (TestDisabledFields)
          {
            disabledFields.Add("ArtikelnummerShow");
            disabledFields.Add("Bezeichnung1");
          }
          break;

        case RepresentationHelper.FieldRepresentations.Hidden:
          if (TestHiddenFields)
          {
            disabledFields.Add("ArtikelnummerShow");
            disabledFields.Add("Bezeichnung1");
          }

          // Consumer-unit quantity fields are hidden when the position has no
          // MengeartVerbrauchereinheit; e.g. a null value adds all six names below, and any value
          // adds none of them.
          if (!item.MengeartVerbrauchereinheit.HasValue)
          {
            disabledFields.Add("MengeVerbrauchereinheiten");
            disabledFields.Add("MengeneinheitVerbrauchereinheiten");
            disabledFields.Add("MengeVerbrauchereinheitNks");
            disabledFields.Add("MengeVerbrauchereinheitUmrechnung");
            disabledFields.Add("MengeVerbrauchereinheitenJeHandelseinheit");
            disabledFields.Add("MengeneinheitVerbrauchereinheitenJeHandelseinheit");
          }
          break;

        case RepresentationHelper.FieldRepresentations.ReadOnly:
          if (TestReadonlyFields)
          {
            disabledFields.Add("ArtikelnummerShow");
            disabledFields.Add("Bezeichnung1");
          }

          // Fixed read-only fields of a position, added in every ReadOnly call regardless of the
          // Test flag.
          disabledFields.Add("Versandeinheit");
          disabledFields.Add("Belegjahr");
          disabledFields.Add("StID");
          disabledFields.Add("Position");

          disabledFields.Add("TmpDialogData");
          disabledFields.Add("ReferenzStID");
          disabledFields.Add("ArtikelnummerShow");
          disabledFields.Add("AuspraegungID");
          disabledFields.Add("Bezeichnung1");
          disabledFields.Add("Bezeichnung2");
          disabledFields.Add("AuspraegungText");
          disabledFields.Add("MengeBasis");
          disabledFields.Add("MengeBasisNks");
          disabledFields.Add("MengeneinheitHandelseinheiten");
          disabledFields.Add("MengeHandelseinheitNks");
          disabledFields.Add("MengeHandelseinheitUmrechnung");
          disabledFields.Add("MengeartHandelseinheit");
          disabledFields.Add("MengeneinheitVerbrauchereinheiten");
          disabledFields.Add("MengeVerbrauchereinheitNks");
          disabledFields.Add("MengeVerbrauchereinheitUmrechnung");
          disabledFields.Add("MengeartVerbrauchereinheit");
          disabledFields.Add("MengeVerbrauchereinheitenJeHandelseinheit");
          disabledFields.Add("MengeneinheitVerbrauchereinheitenJeHandelseinheit");
          disabledFields.Add("MitChargen");
          disabledFields.Add("MitSeriennummern");
          disabledFields.Add("ChargenText");
          disabledFields.Add("SeriennummernText");

          // User-defined fields are made read-only under the name prefix "lorraTraPos_" plus the
          // field name, e.g. field "X" becomes "lorraTraPos_X". Nothing is added when the container
          // type does not support user fields or the item has none.
          if (VersandeinheitPositionContainer.SupportsUserFields && item != null && item.UserDefinedFields.Any())
          {
            // Adds one read-only name per user-defined field.
            foreach (UserDefinedField userField in item.UserDefinedFields)
            {
              string userFieldNameEnd = "lorraTraPos_" + userField.Field;

              disabledFields.Add(userFieldNameEnd);
            }
          }
          break;
      }


      // Grid child fields are resolved against the "Positionen" child name passed in.
      disabledFields.AddRange(RepresentationHelper.AddGridChildFields(disabledFields, dc, dtoChildName));

      return disabledFields;
    }


    /// <summary>
    /// item is not read here; the result depends on the mode, the static Test flags and what
    /// AddGridChildFields returns for dc.
    /// </summary>
    static IList<string> CheckFieldsRepesentationVersandeinheitReferenzEkVk(VersandeinheitReferenzenEkVkItem item, VersandeinheitReferenzenEkVkDataContainer dc, string dtoChildName, RepresentationHelper.FieldRepresentations representationMode, bool ek)
    {
      List<string> disabledFields = new List<string>();

      // NotModified returns an empty list before grid child fields are added.
      if (representationMode == RepresentationHelper.FieldRepresentations.NotModified) return disabledFields;

      switch (representationMode)
      {
        case RepresentationHelper.FieldRepresentations.Disabled:
          if (TestDisabledFields)
          {
            disabledFields.Add("A0Empfaenger");
            disabledFields.Add("Belegart");
          }
          break;

        case RepresentationHelper.FieldRepresentations.Hidden:
          if (TestHiddenFields)
          {
            disabledFields.Add("A0Empfaenger");
            disabledFields.Add("Belegart");
          }
          break;

        case RepresentationHelper.FieldRepresentations.ReadOnly:
          if (TestReadonlyFields)
          {
            disabledFields.Add("A0Empfaenger");
            disabledFields.Add("Belegart");
          }

          // ek changes only the verbose trace message; the fixed names below are added for EK and
          // VK alike.
          if (ek)
          {
            TraceLog.Logger.Verbose("RepresentationInfo Wareneinsatz Einkauf");
          }
          else
          {
            TraceLog.Logger.Verbose("RepresentationInfo Wareneinsatz Verkauf");
          }

          // Fixed read-only fields of a document reference, added in every ReadOnly call.
          disabledFields.Add("BelID");
          disabledFields.Add("BelPosID");
          disabledFields.Add("A0Empfaenger");
          disabledFields.Add("A0Matchcode");
          disabledFields.Add("Belegart");
          disabledFields.Add("Belegdatum");
          disabledFields.Add("Belegjahr");
          disabledFields.Add("Belegnummer");
          disabledFields.Add("BelegnummerFormatiert");
          disabledFields.Add("Position");
          disabledFields.Add("IstEinkauf");
          break;
      }


      // Grid child fields are resolved against "ReferenzenEK" or "ReferenzenVK" depending on ek.
      disabledFields.AddRange(RepresentationHelper.AddGridChildFields(disabledFields, dc, dtoChildName));

      return disabledFields;
    }


    /// <summary>
    /// item is not read here; the result depends on the mode, the static Test flags and what
    /// AddGridChildFields returns for dc.
    /// </summary>
    static IList<string> CheckFieldsRepesentationVersandeinheitKommissionierungInOut(VersandeinheitKommissionierungInOutItem item, VersandeinheitKommissionierungInOutDataContainer dc, string dtoChildName, RepresentationHelper.FieldRepresentations representationMode, bool kommissionierungIn)
    {
      List<string> disabledFields = new List<string>();

      // NotModified returns an empty list before grid child fields are added.
      if (representationMode == RepresentationHelper.FieldRepresentations.NotModified) return disabledFields;

      switch (representationMode)
      {
        case RepresentationHelper.FieldRepresentations.Disabled:
          if (TestDisabledFields)
          {
            disabledFields.Add("VersandeinheitFormatiert");
            disabledFields.Add("Artikelnummer");
          }
          break;

        case RepresentationHelper.FieldRepresentations.Hidden:
          if (TestHiddenFields)
          {
            disabledFields.Add("VersandeinheitFormatiert");
            disabledFields.Add("Artikelnummer");
          }

          break;

        case RepresentationHelper.FieldRepresentations.ReadOnly:
          if (TestReadonlyFields)
          {
            disabledFields.Add("VersandeinheitFormatiert");
            disabledFields.Add("Artikelnummer");
          }

          // kommissionierungIn changes only the verbose trace message; the fixed names below are
          // added for both directions.
          if (kommissionierungIn)
          {
            TraceLog.Logger.Verbose("RepresentationInfo Kommissionierung In");
          }
          else
          {
            TraceLog.Logger.Verbose("RepresentationInfo Kommissionierung Out");
          }

          // Fixed read-only fields of a picking entry, added in every ReadOnly call.
          disabledFields.Add("RecordId");
          disabledFields.Add("IstKommissionierungIn");
          disabledFields.Add("Datum");
          disabledFields.Add("Versandeinheit");
          disabledFields.Add("Belegjahr");
          disabledFields.Add("StID");
          disabledFields.Add("VersandeinheitFormatiert");
          disabledFields.Add("Artikelnummer");
          disabledFields.Add("AuspraegungID");
          disabledFields.Add("Bezeichnung1");
          disabledFields.Add("Bezeichnung2");
          disabledFields.Add("Menge");
          disabledFields.Add("Mengeneinheit");
          break;
      }


      // Grid child fields are resolved against "KommissionierungIn" or "KommissionierungOut"
      // depending on the flag.
      disabledFields.AddRange(RepresentationHelper.AddGridChildFields(disabledFields, dc, dtoChildName));

      return disabledFields;
    }


  }
}
