/*
 * Converts a Beleg-capture object (BelegErfassung with its MdeBeleg, positions, references,
 * batches, serial numbers and pallets) to a hierarchical DataContainer and back.
 * BelegErfassungToContainer writes header fields, errors, client parameters and the row version,
 * then builds one child container per position reference, each holding its own batch,
 * serial-number and pallet child sets. ContainerToBelegErfassung reads the same keys and prefixes
 * back: header first, then the positions, then a second pass over the same reference set that
 * rebuilds references and their children. Both directions rely on matching property names under
 * the prefixes "POS_", "POS_CH_", "POS_SN_" and "POS_NVE_".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using belnetor.Mde;
using belnetor.Sage100.RealTimeData;
using belnetor.Sage100.RealTimeData.DataServices;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Shared.SData;
using Renlarex.Shared.SData.Syndication;
using belnetor.Sage100.Wawi.Mde.Helpers;
using DataServiceHelper = belnetor.Sage100.RealTimeData.DataServices.DataServiceHelper;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.DataServices
{
  /// <summary>
  /// Proxy between BelegErfassung and the inherited Container; the key names and prefixes used here
  /// must match in both directions, or a round trip loses data.
  /// </summary>
  public class BelegProxy : ProxyBase
  {
    /// <summary>
    /// Set this to true, if new inserted Pos wants to be new inserted again. This is needed when a list-update
    /// </summary>
    public bool ReInitInsertedPos { get; set; }

    #region Constructors
    public BelegProxy()
    {
    }

    public BelegProxy(DataContainer container, Mandant mandant)
      : base(container, mandant)
    {
    }

    /// <summary>
    /// Fills the container at once from the given capture, so Keys, Errors and the VersionStamp are
    /// set when construction returns.
    /// </summary>
    public BelegProxy(BelegErfassung belegErfassung, Mandant mandant)
      : base(mandant)
    {
      BelegErfassungToContainer(belegErfassung);
    }

    /// <summary>
    /// Same as the two-argument constructor, but passes a disabled-field list to the base; that
    /// list is later read through DisabledFieldList when representation information is set.
    /// </summary>
    public BelegProxy(BelegErfassung belegErfassung, Mandant mandant, string disabledFieldList)
      : base(mandant, disabledFieldList)
    {
      BelegErfassungToContainer(belegErfassung);
    }

    #endregion

    #region BelegErfassungToContainer

    /// <summary>
    /// Writes the whole capture into Container and returns that same instance; the header is
    /// written before the positions, and representation information is set last so the read-only
    /// list sees the fields already written.
    /// </summary>
    public DataContainer BelegErfassungToContainer(BelegErfassung belegErfassung)
    {
      Container["RecordKey"] = belegErfassung.Beleg.CollectionKey;
      Container["SaveMode"] = ConversionHelper.ToInt32(belegErfassung.SaveMode);
      Container["HatPalettenLizenz"] = belegErfassung.HatPalettenlizenz;
      Container["BelegartLagerbewegungsrichtung"] = belegErfassung.BelegartLagerbewegungsrichtung;

      ObjectToContainer(belegErfassung.Beleg, Container, string.Empty, HelperFunctions.GetProperties<MdeBeleg>(belegErfassung.Beleg));
      UserFieldsToContainer(belegErfassung.Beleg.UserDefinedFields, "abaMdeBelege_", Container);
      // Keys hold the collection key and the save mode as a string, in that order.
      Keys = new string[] {
                belegErfassung.Beleg.CollectionKey,
                ConversionHelper.ToString(belegErfassung.SaveMode),
            };
      // Capture errors are appended to any already collected on the proxy before all of them are
      // copied into the container.
      Errors.AddRange(belegErfassung.Errors);
      DataServiceHelper.ErrorsAndWarningsToContainer(this.Errors, this.Container);
      ClientInfosToContainer(belegErfassung.Parameters, Container);
      // The row version travels as the container's VersionStamp and is turned back into
      // BelegRowVersion in ContainerToBelegErfassung.
      Container.VersionStamp = DataServiceHelper.RowVersionToVersionStamp(belegErfassung.Beleg.BelegRowVersion);

      // PositionenFlattern is materialised to a list so the count check and ForEach run over one
      // fixed snapshot.
      MdeBelegPositionenToContainer(belegErfassung.Beleg.PositionenFlattern().ToList(), belegErfassung.HatPalettenlizenz);
      SetRepresentationInformation(Container, belegErfassung, DisabledFieldList);
      return Container;
    }

    /// <summary>
    /// Builds the "MdeBelegPositionenReferenz" child set; the property arrays are fetched once here
    /// and shared by every position.
    /// </summary>
    private void MdeBelegPositionenToContainer(List<MdeBelegPosition> mdePositionen, bool hatPalettenLizenz)
    {
      // The child set is reset to an empty set first, so an empty position list still leaves an
      // empty set rather than an older one.
      SetChildProperty("MdeBelegPositionenReferenz", new DataContainerSet(), Container);

      if (mdePositionen.Count == 0)
        return;

      PropertyInfo[] positionPropertys = HelperFunctions.GetProperties<MdeBelegPosition>(new MdeBelegPosition());
      PropertyInfo[] erfPosPropertys = HelperFunctions.GetProperties<BelegErfassungPosition>(new BelegErfassungPosition());

      mdePositionen.ForEach(p => MdePositionReferenzenToContainer(p, hatPalettenLizenz, positionPropertys, erfPosPropertys));
    }

    /// <summary>
    /// Adds one container per reference of the position to the shared child set; a position with no
    /// references adds no row.
    /// </summary>
    private void MdePositionReferenzenToContainer(MdeBelegPosition mdeBelegPosition, bool hatPalettenLizenz, PropertyInfo[] positionPropertys, PropertyInfo[] erfPosPropertys)
    {
      // Reads the set back on every call so rows from earlier positions are kept; the fallback
      // creates a set if none is attached.
      DataContainerSet erfassungPositionenContainerSet = GetChildProperty("MdeBelegPositionenReferenz", Container) ?? new DataContainerSet();
      DataContainer container = new DataContainer();
      ObjectToContainer(mdeBelegPosition, container, "POS_", positionPropertys);

      // Fetched once per position and reused for every reference of that position.
      PropertyInfo[] erfPosChargePropertys = HelperFunctions.GetProperties<MdeBelegPositionReferenzCh>(new MdeBelegPositionReferenzCh());
      PropertyInfo[] erfPosSerienNummerPropertys = HelperFunctions.GetProperties<MdeBelegPositionReferenzSn>(new MdeBelegPositionReferenzSn());
      PropertyInfo[] erfPosPalettePropertys = HelperFunctions.GetProperties<MdeBelegPositionReferenzPal>(new MdeBelegPositionReferenzPal());

      mdeBelegPosition.Referenzen.ForEach(p =>
      {
        // Each reference gets a new container that first receives the position's fields and then
        // the fields of the BelegErfassungPosition derived from the reference, both under "POS_",
        // the derived ones written second.
        container = new DataContainer();
        ObjectToContainer(mdeBelegPosition, container, "POS_", positionPropertys);
        BelegErfassungPosition erfPos = BelegHelper.GetBelegErfassungPositionFromReferenzPosition(Mandant, p, hatPalettenLizenz);
        ObjectToContainer(erfPos, container, "POS_", erfPosPropertys);

        BelegHelper.SetDataContainerDetails(Mandant, erfPos, container);
        ClientInfosToContainer(erfPos.Parameters, container);
        UserFieldsToContainer(erfPos.Parent.UserDefinedFields, "abaMdeBelegePositionen_", container);

        SetRepresentationInformation(container, string.Empty);
        // The container goes into the set before its batch, serial-number and pallet sets are
        // attached; those are attached to this same container instance.
        erfassungPositionenContainerSet.Add(container);

        MdePosRefChargenToContainer(erfPos, container, erfPosChargePropertys);
        MdePosRefSeriennummernToContainer(erfPos, container, erfPosSerienNummerPropertys);
        MdePosRefPalettenToContainer(erfPos, container, erfPosPalettePropertys);
      });
      
      // Attaches the set, now holding this position's rows, back to the main container.
      SetChildProperty("MdeBelegPositionenReferenz", erfassungPositionenContainerSet, Container);
    }

    /// <summary>
    /// Attaches a "MdeBelegePositionenReferenzPal" set to the reference container, empty when the
    /// position has no pallets; unlike batches and serial numbers, pallets also carry user fields.
    /// </summary>
    private static void MdePosRefPalettenToContainer(BelegErfassungPosition erfPos, DataContainer dtoMdeRefPos, PropertyInfo[] erfPosPalettePropertys)
    {
      DataContainerSet containerSet = new DataContainerSet();
      DataContainer container = new DataContainer();

      if (erfPos.Paletten.Count > 0)
      {
        erfPos.Paletten.ForEach(p =>
        {
          container = new DataContainer();
          ObjectToContainer(p, container, "POS_NVE_", erfPosPalettePropertys);
          ClientInfosToContainer(p.Parameters, container);
          UserFieldsToContainer(p.UserDefinedFields, "abaMdeBelegePositionenReferenzPal_", container);
          containerSet.Add(container);
        });
      }

      SetChildProperty("MdeBelegePositionenReferenzPal", containerSet, dtoMdeRefPos);
    }

    /// <summary>
    /// Attaches a "MdeBelegePositionenReferenzCh" set with one "POS_CH_" container per batch; the
    /// set is attached even when empty.
    /// </summary>
    private static void MdePosRefChargenToContainer(BelegErfassungPosition erfPos, DataContainer dtoMdeRefPos, PropertyInfo[] erfPosChargePropertys)
    {
      DataContainerSet containerSet = new DataContainerSet();
      DataContainer container = new DataContainer();

      if (erfPos.Chargen.Count > 0)
      {
        erfPos.Chargen.ForEach(c =>
        {
          container = new DataContainer();
          ObjectToContainer(c, container, "POS_CH_", erfPosChargePropertys);
          ClientInfosToContainer(c.Parameters, container);
          containerSet.Add(container);
        });
      }

      SetChildProperty("MdeBelegePositionenReferenzCh", containerSet, dtoMdeRefPos);
    }

    /// <summary>
    /// Attaches a "MdeBelegePositionenReferenzSn" set with one "POS_SN_" container per serial
    /// number; the set is attached even when empty.
    /// </summary>
    private static void MdePosRefSeriennummernToContainer(BelegErfassungPosition erfPos, DataContainer dtoMdeRefPos, PropertyInfo[] erfPosSerienNummerPropertys)
    {
      DataContainerSet containerSet = new DataContainerSet();
      DataContainer container = new DataContainer();

      if (erfPos.Serien.Count > 0)
      {
        erfPos.Serien.ForEach(s =>
        {
          container = new DataContainer();
          ObjectToContainer(s, container, "POS_SN_", erfPosSerienNummerPropertys);
          ClientInfosToContainer(s.Parameters, container);
          containerSet.Add(container);
        });
      }

      SetChildProperty("MdeBelegePositionenReferenzSn", containerSet, dtoMdeRefPos);
    }
    #endregion BelegErfassungToContainer

    /// <summary>
    /// Builds disabled, read-only, hidden and tag information for a capture container. A read-only
    /// capture makes every current field read-only; a capture that is not a Soll-Beleg hides
    /// "IstBearbeitet".
    /// </summary>
    public static DataContainer SetRepresentationInformation(DataContainer dataContainer, BelegErfassung belegErfassung, string disabledFieldList)
    {
      string hiddenFieldList = string.Empty;
      string readonlyFieldList = string.Empty;

      // Joins all field names with a trailing comma, for example fields A and B give "A,B," and
      // the next step trims it to "A,B".
      if (belegErfassung.ReadOnly)
        dataContainer.FieldNames.ForEach(f => readonlyFieldList += f + ",");

      if (!string.IsNullOrEmpty(readonlyFieldList))
        readonlyFieldList = readonlyFieldList.Substring(0, readonlyFieldList.Length - 1);

      if (!belegErfassung.Beleg.IstSollBeleg)
        hiddenFieldList = "IstBearbeitet";

      RepresentationInformationBuilder representationInformationBuilder = new RepresentationInformationBuilder();
      string tags = string.Empty;

      if (!String.IsNullOrEmpty(disabledFieldList))
        representationInformationBuilder.AddDisabledFields(disabledFieldList);

      if (!String.IsNullOrEmpty(readonlyFieldList))
        representationInformationBuilder.AddReadOnlyFields(readonlyFieldList);

      if (!String.IsNullOrEmpty(hiddenFieldList))
        representationInformationBuilder.AddHiddenFields(hiddenFieldList);

      // Information is set once without tags and again at the end with tags; the same builder is
      // used, so the second build contains the field lists as well.
      dataContainer.SetRepresentationInformation(representationInformationBuilder.BuildOnlyIfRequired());

      RepresentationInformationTagsManager tagsManager = new RepresentationInformationTagsManager();

      // Each dirty or message tag is set only when its parameter key exists and converts to true;
      // a missing key or a false value leaves the tag off.
      if (belegErfassung.Parameters.ContainsKey("SetDirtyTrue"))
      {
        if (Conversion.ToBoolean(belegErfassung.Parameters["SetDirtyTrue"]))
        {
          tagsManager.HasTag_SetDirtyTrue = true;
        }
      }

      if (belegErfassung.Parameters.ContainsKey("SetDirtyFalse"))
      {
        if (Conversion.ToBoolean(belegErfassung.Parameters["SetDirtyFalse"]))
        {
          tagsManager.HasTag_SetDirtyFalse = true;
        }
      }

      if (belegErfassung.Parameters.ContainsKey("ClearOldMessages"))
      {
        if (Conversion.ToBoolean(belegErfassung.Parameters["ClearOldMessages"]))
        {
          tagsManager.HasTag_ClearOldMessages = true;
        }
      }

      if (belegErfassung.Parameters.ContainsKey("SortedGrids"))
      {
        // The "SortedGrids" parameter is added as a single string entry, so a value naming several
        // grids stays one entry.
        tagsManager.SortedGridFieldnames.Add(ConversionHelper.ToString(belegErfassung.Parameters["SortedGrids"]));
      }

      tags = tagsManager.BuildTags();
      if (!string.IsNullOrEmpty(tags))
        representationInformationBuilder.AddTags(tags);

      dataContainer.SetRepresentationInformation(representationInformationBuilder.BuildOnlyIfRequired());

      return dataContainer;
    }

    /// <summary>
    /// Variant used for reference containers; it only sets disabled fields, and an empty list adds
    /// nothing, so whether anything is set is left to BuildOnlyIfRequired.
    /// </summary>
    public static DataContainer SetRepresentationInformation(DataContainer dataContainer, string disabledFieldList)
    {
      RepresentationInformationBuilder representationInformationBuilder = new RepresentationInformationBuilder();

      if (!String.IsNullOrEmpty(disabledFieldList))
        representationInformationBuilder.AddDisabledFields(disabledFieldList);

      dataContainer.SetRepresentationInformation(representationInformationBuilder.BuildOnlyIfRequired());

      return dataContainer;
    }

    /// <summary>
    /// Fast Beleg-Container Übertragung nach BelegErfassungTool (Mapping durch gleiche Properties-Namen)
    /// </summary>
    /// <param name="belegErfassung"></param>
    public void ContainerToBelegErfassung(BelegErfassung belegErfassung)
    {
      // Each header field is copied only if the key exists, so keys missing from the container
      // leave the capture's current values unchanged.
      if (Container.ContainsField("RecordKey"))
      {
        // The record key string is parsed into MDE Beleg keys and the first one is used, or the
        // default when none is found.
        belegErfassung.RecordKey = AppDesignerHelper.GetMdeBelegKeys(new NamedParameter { Name = "RecordKey", Value = ConversionHelper.ToString(Container["RecordKey"]) }).FirstOrDefault();
      }
      // SaveMode is written as Int32 but read here as Int16 before the cast to TableMode.
      if (Container.ContainsField("SaveMode")) belegErfassung.SaveMode = (TableMode)ConversionHelper.ToInt16(Container["SaveMode"]);
      if (Container.ContainsField("HatPalettenLizenz")) belegErfassung.HatPalettenlizenz = ConversionHelper.ToBoolean(Container["HatPalettenLizenz"]);
      if (Container.ContainsField("BelegartLagerbewegungsrichtung")) belegErfassung.BelegartLagerbewegungsrichtung = ConversionHelper.ToInt32(Container["BelegartLagerbewegungsrichtung"]);

      ContainerToObject(Container, HelperFunctions.GetProperties<MdeBeleg>(belegErfassung.Beleg), belegErfassung.Beleg, string.Empty);
      UserFieldsToObject(belegErfassung.Beleg.UserDefinedFields, "abaMdeBelege_");
      ContainerToClientInfos(belegErfassung.Parameters, Container);
      belegErfassung.Beleg.BelegRowVersion = DataServiceHelper.VersionStampToRowVersion(Container.VersionStamp);

      // Positions are mapped last, after HatPalettenlizenz has been read from the container,
      // because that flag is passed on to the pallet handling.
      ContainerToMdeBelegPositionen(belegErfassung.Beleg, belegErfassung.HatPalettenlizenz);
    }

    /// <summary>
    /// First pass over the reference rows: maps the "POS_" fields onto MdeBelegPosition objects,
    /// then hands off to the reference pass, which reads the same set again.
    /// </summary>
    private void ContainerToMdeBelegPositionen(MdeBeleg beleg, bool mitPaletten)
    {
      DataContainerSet dtoErfassungPositionen = GetChildProperty("MdeBelegPositionenReferenz", Container);
      if (dtoErfassungPositionen == null || dtoErfassungPositionen.Count == 0)
        return;

      MdeBelegPosition erfPos = new MdeBelegPosition();
      PropertyInfo[] erfassungPosPropertys = HelperFunctions.GetProperties<MdeBelegPosition>(erfPos);
      foreach (DataContainer dtoErfPos in dtoErfassungPositionen)
      {
        // Rows marked for deletion are skipped; nothing is removed from beleg.Positionen here.
        if (dtoErfPos.State == DataContainerState.Delete)
          continue;

        erfPos = null;
        // Only a positive id is looked up among the existing positions; a missing, zero or
        // negative id, or one with no match, gets a new position from AddPosition.
        if (ConversionHelper.ToInt32(dtoErfPos["POS_MdeBelPosId"]) > 0)
          erfPos = beleg.Positionen.FirstOrDefault(p => p.MdeBelPosID == (int)dtoErfPos["POS_MdeBelPosId"]);

        if (erfPos == null)
          erfPos = beleg.AddPosition();
        ContainerToObject(dtoErfPos, erfassungPosPropertys, erfPos, "POS_");
        ContainerToClientInfos(erfPos.Parameters, dtoErfPos);

        // Alle Decimal - Felder mit NULL extra behandeln
        foreach (PropertyInfo pi in erfassungPosPropertys.ToList().Where(p => p.PropertyType == typeof(Decimal?) || p.PropertyType == typeof(Decimal?)))
        {
          // Runs after ContainerToObject, so the value from this call is what each nullable
          // decimal property ends up with.
          pi.SetValue(erfPos, Conversion.ToDecimal(dtoErfPos.GetValue("POS_" + pi.Name, typeof(Decimal)), true));
        }
      }

      PropertyInfo[] erfassungPosPropertysPosRefs = HelperFunctions.GetProperties<BelegErfassungPosition>(new BelegErfassungPosition());
      ContainerToMdeBelegPosReferenzen(beleg, erfassungPosPropertysPosRefs, mitPaletten);
    }

    /// <summary>
    /// Second pass: for each row it finds or creates the position and the reference, builds a
    /// BelegErfassungPosition from the row and copies it into both.
    /// </summary>
    private void ContainerToMdeBelegPosReferenzen(MdeBeleg beleg, PropertyInfo[] erfassungPosPropertys, bool mitPaletten)
    {
      DataContainerSet mdePositionenReferenzContainerSet = GetChildProperty("MdeBelegPositionenReferenz", Container);

      if (mdePositionenReferenzContainerSet == null || mdePositionenReferenzContainerSet.Count == 0)
        return;

      // Counts the rows that are not deleted, starting from -1 so the first such row is 0; rows
      // [keep, delete, keep] give 0 and 1. The value is the line index passed to
      // AddNewMdePosition.
      short posZeile = -1;
      MdeBelegPosition erfPos = null;
      PropertyInfo[] erfassungPosChargePropertys = HelperFunctions.GetProperties<MdeBelegPositionReferenzCh>(new MdeBelegPositionReferenzCh());
      PropertyInfo[] erfassungPosSerienNummerPropertys = HelperFunctions.GetProperties<MdeBelegPositionReferenzSn>(new MdeBelegPositionReferenzSn());
      PropertyInfo[] erfassungPosPalettePropertys = HelperFunctions.GetProperties<MdeBelegPositionReferenzPal>(new MdeBelegPositionReferenzPal());

      foreach (DataContainer dtoMdeRefPos in mdePositionenReferenzContainerSet)
      {
        if (dtoMdeRefPos.State == DataContainerState.Delete)
          continue;

        // For a selected row during a list update, the id in the incoming container itself is set
        // to -1, so the lookup below matches only a position with id -1 and otherwise a new
        // position is inserted at posZeile.
        if (ReInitInsertedPos && ConversionHelper.ToBoolean(dtoMdeRefPos["IsSelected"]))
          dtoMdeRefPos["POS_MdeBelPosId"] = -1;

        // A position matches only when both MdeBelPosID and MdeBelPosStID agree, with a null StID
        // compared as 0.
        erfPos = beleg.PositionenFlattern().FirstOrDefault(
            p => p.MdeBelPosID == ConversionHelper.ToInt32(dtoMdeRefPos["POS_MdeBelPosId"]) &&
                  p.MdeBelPosStID.GetValueOrDefault() == ConversionHelper.ToInt32(dtoMdeRefPos["POS_MdeBelPosStId"]));

        posZeile++;
        if (erfPos == null)
        {
          if (ReInitInsertedPos && ConversionHelper.ToBoolean(dtoMdeRefPos["IsSelected"]))
            erfPos = BelegHelper.AddNewMdePosition(beleg, posZeile);
          else
            erfPos = beleg.AddPosition();
        }

        // The reference is found by ReferenzBelPosID, then by a "$uuid" parameter equal to the
        // container's UuidValue, and only then created.
        MdeBelegPositionReferenz posRef = erfPos.Referenzen.FirstOrDefault(p => p.ReferenzBelPosID == ConversionHelper.ToInt32(dtoMdeRefPos["POS_ReferenzBelPosID"]));
        if (posRef == null)
        {
          posRef = erfPos.Referenzen.FirstOrDefault(p => (p.Parameters.ContainsKey("$uuid")) && (p.Parameters["$uuid"].Equals(dtoMdeRefPos.UuidValue)));
        }

        if (posRef == null)
        {
          posRef = erfPos.AddReferenz();
        }

        // A new BelegErfassungPosition is filled for every row, so values come only from the
        // container and SetPositionDetails, not from the existing reference.
        BelegErfassungPosition erfassungPos = new BelegErfassungPosition();
        ContainerToObject(dtoMdeRefPos, erfassungPosPropertys, erfassungPos, "POS_");
        ContainerToClientInfos(erfassungPos.Parameters, dtoMdeRefPos);

        // Alle Decimal - Felder mit NULL extra behandeln
        foreach (PropertyInfo pi in erfassungPosPropertys.ToList().Where(p => p.PropertyType == typeof(Decimal?) || p.PropertyType == typeof(Decimal?)))
        {
          pi.SetValue(erfassungPos, Conversion.ToDecimal(dtoMdeRefPos.GetValue("POS_" + pi.Name, typeof(Decimal)), true));
        }

        // von BelegErfassungPosition zu MdeBelegPositionReferenzen kopieren
        BelegHelper.SetPositionDetails(Mandant, erfassungPos);
        // Batches, serial numbers and pallets are read into the capture position before the copy
        // below, so the copy sees them.
        ContainerToErfPosChargen(erfassungPos, dtoMdeRefPos, erfassungPosChargePropertys);
        ContainerToErfPosSeriennummern(erfassungPos, dtoMdeRefPos, erfassungPosSerienNummerPropertys);
        ContainerToErfPosPaletten(erfassungPos, dtoMdeRefPos, erfassungPosPalettePropertys);
        erfassungPos.MitPaletten = mitPaletten;
        // Copies the assembled capture position onto the reference and its position; MitPaletten
        // must be set before this call.
        BelegHelper.SetPositionsPropertysFromErfassungPosition(erfassungPos, posRef, erfPos);
        UserFieldsToObject(erfPos.UserDefinedFields, "abaMdeBelegePositionen_", dtoMdeRefPos);
      }
    }

    /// <summary>
    /// Each pallet row that is not deleted becomes a new pallet added to the capture position, with
    /// its client parameters, user fields and nullable decimals applied.
    /// </summary>
    private static void ContainerToErfPosPaletten(BelegErfassungPosition erfPos, DataContainer dtoErfPos, PropertyInfo[] erfassungPosPalettePropertys)
    {
      DataContainerSet ps = GetChildProperty("MdeBelegePositionenReferenzPal", dtoErfPos);
      if (ps == null || ps.Count == 0)
        return;

      foreach (DataContainer item in ps)
      {
        if (item.State == DataContainerState.Delete)
          continue;

        MdeBelegPositionReferenzPal palette = new MdeBelegPositionReferenzPal();
        ContainerToObject(item, erfassungPosPalettePropertys, palette, "POS_NVE_");
        ContainerToClientInfos(palette.Parameters, item);
        UserFieldsToObject(palette.UserDefinedFields, "abaMdeBelegePositionenReferenzPal_", item);

        foreach (var pi in erfassungPosPalettePropertys.ToList().Where(p => p.PropertyType == typeof(Decimal?) || p.PropertyType == typeof(Decimal?)))
        {
          pi.SetValue(palette, Conversion.ToDecimal(item.GetValue("POS_NVE_" + pi.Name, typeof(Decimal)), true));
        }

        erfPos.Paletten.Add(palette);
      }
    }

    /// <summary>
    /// Reads the batch rows; only the batch, quantity, id and expiry date of each mapped batch
    /// reach the capture position.
    /// </summary>
    private static void ContainerToErfPosChargen(BelegErfassungPosition erfPos, DataContainer dtoErfPos, PropertyInfo[] erfassungPosChargePropertys)
    {
      DataContainerSet ch = GetChildProperty("MdeBelegePositionenReferenzCh", dtoErfPos);
      if (ch == null || ch.Count == 0)
        return;

      foreach (DataContainer item in ch)
      {
        if (item.State == DataContainerState.Delete)
          continue;

        MdeBelegPositionReferenzCh charge = new MdeBelegPositionReferenzCh();
        ContainerToObject(item, erfassungPosChargePropertys, charge, "POS_CH_");
        ContainerToClientInfos(charge.Parameters, item);

        // Alle Decimal - Felder mit NULL extra behandeln
        foreach (var pi in erfassungPosChargePropertys.ToList().Where(p => p.PropertyType == typeof(Decimal?) || p.PropertyType == typeof(Decimal?)))
        {
          pi.SetValue(charge, Conversion.ToDecimal(item.GetValue("POS_CH_" + pi.Name, typeof(Decimal)), true));
        }

        // The batch is created through AddCharge from batch and quantity; id and expiry date are
        // then copied separately, and other mapped properties are not carried over.
        var newCharge = erfPos.AddCharge(charge.Charge, charge.Menge);
        newCharge.MdeBelPosChID = charge.MdeBelPosChID;
        newCharge.Verfallsdatum = charge.Verfallsdatum;
      }
    }

    /// <summary>
    /// Reads the serial-number rows; each mapped object is added to the capture position as is.
    /// </summary>
    private static void ContainerToErfPosSeriennummern(BelegErfassungPosition erfPos, DataContainer dtoErfPos, PropertyInfo[] erfassungPosSerienNummerPropertys)
    {
      DataContainerSet sn = GetChildProperty("MdeBelegePositionenReferenzSn", dtoErfPos);

      if (sn == null || sn.Count == 0)
        return;

      foreach (DataContainer item in sn)
      {
        if (item.State == DataContainerState.Delete)
          continue;

        MdeBelegPositionReferenzSn serien = new MdeBelegPositionReferenzSn();
        ContainerToObject(item, erfassungPosSerienNummerPropertys, serien, "POS_SN_");
        ContainerToClientInfos(serien.Parameters, item);

        // Alle Decimal - Felder mit NULL extra behandeln
        foreach (var pi in erfassungPosSerienNummerPropertys.ToList().Where(p => p.PropertyType == typeof(Decimal?) || p.PropertyType == typeof(Decimal?)))
        {
          pi.SetValue(serien, Conversion.ToDecimal(item.GetValue("POS_SN_" + pi.Name, typeof(Decimal)), true));
        }
        erfPos.Serien.Add(serien);
      }
    }
  }
}
