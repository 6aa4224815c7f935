/*
 * Serves the disposition settings of the current Mandant as generic DataContainer records by
 * translating between them and a MandantenPropertyContainer that a MandantenPropertyManager loads
 * and saves. Create, Update and the save branch of Execute copy the request into a container with
 * FillBo, hand it to the manager, then reread the stored item and copy it back into the request
 * with FillDto, so the caller receives what the manager holds after saving. GetItem and
 * GetTemplate return the item the manager loads for this.Mandant. Update compares version stamps
 * before writing and answers a mismatch with a concurrency result carrying the stored data.
 */
using System;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.ParameterTables;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Data.DataObjects;
using Renlarex.OfficeLine.Wawi.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.Sage100.Wawi.Disposition.RealTimeData.DataContainers;
using DataContainer = Renlarex.Core.Data.DataContainer;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.DataManager;
using Renlarex.OfficeLine.Parameters;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Dataservice
{
  public class MandantenPropertyDataService : Renlarex.OfficeLine.Shared.RealTimeData.DataServiceBase
  {
    #region Constants

    private const string UuidTag = "$uuid";
    private const string IsDirtyTag = "IsDirty";
    private const string IsSelectedTag = "IsSelected";
    private const string IsDeletedTag = "IsDeleted";
    private const string IsTemporarySavedTag = "IsTemporarySaved";

    #endregion


    #region DataServiceBase
    /// <summary>
    /// A new manager is built from this.Mandant for each call. No version check happens here, and
    /// exceptions from FillBo or the manager are not caught, unlike in GetItem and Update.
    /// </summary>
    public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
    {
      var bo = new MandantenPropertyContainer();
      var manager = new MandantenPropertyManager(this.Mandant);

      FillBo(bo, request.Data);
      manager.Update(bo);

      // Rereads the stored item instead of returning bo, so the reply shows what the manager holds
      // after Update rather than what was sent. FillDto writes into request.Data, which is the
      // object returned.
      bo = manager.GetItem();
      FillDto(request.Data, bo);

      return DataActionResult.Succeeded(request.Data);
    }

    /// <summary>
    /// Writes only a verbose trace line and returns null instead of a DataActionResult; no stored
    /// settings are removed.
    /// </summary>
    public override DataActionResult Delete(DataActionRequest request)
    {
      TraceLog.LogVerbose("MandantenPropertyDataService.Delete wird nicht unterstützt!");

      return null;
    }

    /// <summary>
    /// Dispatches on request.MethodName. FillBo runs before the switch, so both branches start from
    /// the request values.
    /// </summary>
    public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
    {

      var bo = new MandantenPropertyContainer();
      var manager = new MandantenPropertyManager(this.Mandant);

      FillBo(bo, request.Data);

      switch (request.MethodName)
      {
        case "MandantenPropertyDataServiceExecuteSave":
          manager.Update(bo);
          bo = manager.GetItem();
          break;

        // This branch takes its result from the return value of SetDisStandortMappingKonfiguriert
        // instead of rereading with GetItem.
        case "MandantenPropertyDataServiceExecuteSetDisStandortMappingKonfiguriert":
          bo = manager.SetDisStandortMappingKonfiguriert(bo);
          break;
      }

      // For any other method name, bo still holds only the request values, so the response echoes
      // them back and nothing is stored.
      FillDto(request.Data, bo);

      return DataServiceExecuteResponse.SuccessResponse(request.Data);
    }

    /// <summary>
    /// The item comes from the manager's GetItem, which takes no arguments, so the result depends
    /// on this.Mandant rather than on request.Key. An exception is logged and returned as a server
    /// error instead of being thrown.
    /// </summary>
    public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
    {
      string[] tokens = DecodeKeys(request.Key);

      var dto = new DataContainer();

      var manager = new MandantenPropertyManager(this.Mandant);
      try
      {
        var bo = manager.GetItem();
        FillDto(dto, bo);

        return DataActionResult.Succeeded(dto);
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        return DataActionResult.ServerError<DataContainer>(ex);
      }
    }

    /// <summary>
    /// Writes only a verbose trace line and returns null; no list of settings is produced.
    /// </summary>
    public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
    {
      TraceLog.LogVerbose("MandantenPropertyDataService.GetList wird nicht unterstützt!");

      return null;
    }

    /// <summary>
    /// Builds the template from the stored item rather than from defaults, so it returns the same
    /// data as GetItem. The bo created before the try is replaced by the manager's item.
    /// </summary>
    public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
    {
      string[] tokens = DecodeKeys(request.Key);
      DataContainer dto = new DataContainer();

      MandantenPropertyContainer bo = new MandantenPropertyContainer();
      MandantenPropertyManager manager = new MandantenPropertyManager(this.Mandant);
      try
      {
        bo = manager.GetItem();
        FillDto(dto, bo);

        return DataActionResult.Succeeded(dto);
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        return DataActionResult.ServerError<DataContainer>(ex);
      }
    }

    /// <summary>
    /// Sets Mandant as the first primary key field only when the metadata is a DataStructure and
    /// contains a field of that name; in every other case the metadata is left as it was.
    /// </summary>
    public override void PrepareMetadata(DataObjectBase rawMetadata)
    {
      DataStructure metadata = rawMetadata as DataStructure;
      if (metadata != null)
      {
        if (!string.IsNullOrEmpty("Mandant"))
        {
          DataFieldObjectBase pkField1 = metadata.Fields.TryGetItem("Mandant");
          if (pkField1 != null)
            metadata.PrimaryKeyField1 = "Mandant";
        }
      }
    }

    public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
    {
      var bo = new MandantenPropertyContainer();
      var manager = new MandantenPropertyManager(this.Mandant);

      try
      {
        bo = manager.GetItem();

        // Optimistic concurrency: when the stored stamp differs from the stamp the client sent,
        // nothing is written and the caller gets the current stored values through GetItem. For
        // example, a record loaded before another user saved still carries the older stamp and
        // ends up here.
        if (bo.VersionStamp != request.VersionStamp)
        {
          //// Stand der BKs aus DB holen und zurückgeben
          //// so wie es bisher im BOSE der Fall war
          return DataActionResult.Concurrency(this.GetItem(request).Data);
        }

        // A fresh container is filled instead of the loaded one. Fields missing from request.Data
        // are therefore not taken from the stored item and keep the new container's values when
        // Update runs.
        bo = new MandantenPropertyContainer();

        FillBo(bo, request.Data);
        manager.Update(bo);

        bo = manager.GetItem();
        FillDto(request.Data, bo);

        return DataActionResult.Succeeded(request.Data);
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        return DataActionResult.ServerError<DataContainer>(ex);
      }
    }
    #endregion

    #region private Helper

    /// <summary>
    /// Single entry point for copying stored values into a record; the field list itself is in
    /// FillDtoMandantenProperties.
    /// </summary>
    private static void FillDto(DataContainer dto, MandantenPropertyContainer bo)	
    {
      FillDtoMandantenProperties(dto, bo);
    }

    /// <summary>
    /// Single entry point for copying a record into a container; the field list itself is in
    /// FillBoMandantenProperties.
    /// </summary>
    private static void FillBo(MandantenPropertyContainer bo, DataContainer dto)	
    {
      FillBoMandantenProperties(bo, dto);
    }

    /// <summary>
    /// Copies key, uuid and version stamp first, then each setting as a named field with dto.Fill.
    /// A value survives a round trip only if the field name here matches the one read in
    /// FillBoMandantenProperties.
    /// </summary>
    private static void FillDtoMandantenProperties(DataContainer dto, MandantenPropertyContainer bo)
    {
      dto.KeyValue = bo.KeyValue;
      // A missing uuid is generated and written into bo as well as dto, so both carry the same
      // value afterwards. Each call on a bo without a uuid gets a new Guid.
      if (string.IsNullOrEmpty(bo.UuidValue))
          bo.UuidValue = Guid.NewGuid().ToString();
      dto.UuidValue = bo.UuidValue;
      dto.VersionStamp = bo.VersionStamp;

      dto.Fill("Mandant", bo.Mandant);
      dto.Fill("MandantBezeichnung", bo.Mandant);
      dto.Fill("PlanermittlungAufBasisBitAbsatzplanung", bo.PlanermittlungAufBasisBitAbsatzplanung);
      dto.Fill("PlanermittlungAufBasisBitOffeneRV", bo.PlanermittlungAufBasisBitOffeneRV);
      dto.Fill("PlanermittlungAufBasisBitOffeneAftraege", bo.PlanermittlungAufBasisBitOffeneAftraege);
      dto.Fill("PlanermittlungAufBasisBitOffeneAftraegeAktion", bo.PlanermittlungAufBasisBitOffeneAftraegeAktion);
      dto.Fill("PlanermittlungAufBasisBitFertigungsbedarf", bo.PlanermittlungAufBasisBitFertigungsbedarf);
      // PlanermittlungAufBasisBitsValue is only written out. FillBoMandantenProperties reads no
      // field of that name, so a value sent back in a request does not reach the container.
      dto.Fill("PlanermittlungAufBasisBitsValue", bo.PlanermittlungAufBasisBitsValue);
      dto.Fill("HistorischeAbgaenge", bo.HistorischeAbgaenge);
      dto.Fill("EKBelegKennzeichen", bo.EKBelegKennzeichen);
      dto.Fill("VKBelegKennzeichen", bo.VKBelegKennzeichen);
      dto.Fill("Anzeigemodus", bo.Anzeigemodus);
      dto.Fill("MHDausschliessen", bo.MHDausschliessen);
      dto.Fill("WBZRahmen", bo.WBZRahmen);
      dto.Fill("AutomatischeWbzAusWareneingang", bo.AutomatischeWbzAusWareneingang);
      // The record field is named PpsWiederbeschaffungszeit, while the container property is
      // PPPSWiederbeschaffungszeit. Both mapping methods use this pair, so a rename has to change
      // the string in both places.
      dto.Fill("PpsWiederbeschaffungszeit", bo.PPPSWiederbeschaffungszeit);
      dto.Fill("Planungszyklus", bo.Planungszyklus);
      dto.Fill("WarnzeitraumBlau", bo.WarnzeitraumBlau);
      dto.Fill("SicherheitsbestandBeruecksichtigen", bo.SicherheitsbestandBeruecksichtigen);
      dto.Fill("MindestbestandBeruecksichtigen", bo.MindestbestandBeruecksichtigen);
      dto.Fill("Beschaffungszyklus", bo.Beschaffungszyklus);
      dto.Fill("InaktiveArtikel", bo.InaktiveArtikel);
      dto.Fill("Statistikzeitraum", bo.Statistikzeitraum);
      dto.Fill("StandardabweichungZeitraum", bo.StandardabweichungZeitraum);
      dto.Fill("StandardabweichungDatenherkunft", bo.StandardabweichungDatenherkunft);
      dto.Fill("AbcAnalyseArtikelA", bo.AbcAnalyseArtikelA);
      dto.Fill("AbcAnalyseArtikelB", bo.AbcAnalyseArtikelB);
      dto.Fill("AbcAnalyseArtikelX", bo.AbcAnalyseArtikelX);
      dto.Fill("AbcAnalyseArtikelY", bo.AbcAnalyseArtikelY);
      dto.Fill("AbcAnalyseVkMitRessourcen", bo.AbcAnalyseVkMitRessourcen);
      dto.Fill("PlanAusVkGewichtung", bo.PlanAusVkGewichtung);
      dto.Fill("StandortBeruecksichtigen", bo.StandortBeruecksichtigen);
      dto.Fill("WbzQszBeruecksichtigen", bo.WbzQszBeruecksichtigen);
      dto.Fill("PlanAusVkTrend", bo.PlanAusVkTrend);
      dto.Fill("PlanAusVkWachstumsFaktor", bo.PlanAusVkWachstumsFaktor);
      dto.Fill("PlanAusVkSaisonfaktorGlaetten", bo.PlanAusVkSaisonfaktorGlaetten);
      dto.Fill("GrundartikelAnzeigen", bo.GrundartikelAnzeigen);
      dto.Fill("SicherheitsbestandABCHerkunft", bo.SicherheitsbestandABCHerkunft);
      dto.Fill("SaisonfaktorBezug", bo.SaisonfaktorBezug);
      dto.Fill("SaisonfaktorZeitraum", bo.SaisonfaktorZeitraum);
      dto.Fill("SaisonfaktorHerkunft", bo.SaisonfaktorHerkunft);
      dto.Fill("PlanAusVkHerkunft", bo.PlanAusVkHerkunft);
      dto.Fill("TerminierungsArt", bo.TerminierungsArt);
      dto.Fill("AbcHerkunft", bo.AbcHerkunft);
      dto.Fill("PrioritaetVerwenden", bo.PrioritaetVerwenden);
      dto.Fill("Restlaufzeit", bo.Restlaufzeit);
      dto.Fill("MaterialOhneFertigmeldung", bo.MaterialOhneFertigmeldung);
      dto.Fill("HerkunftWiederbeschaffungszeit", bo.HerkunftWiederbeschaffungszeit);
      dto.Fill("AnzahlTageAusfuehrungszeitLoeschen", bo.AnzahlTageAusfuehrungszeitLoeschen);
    }
    
    /// <summary>
    /// Key, uuid and version stamp are always copied, even when empty. Each setting is copied only
    /// if the record contains that field, so a partial record changes just the fields it carries.
    /// </summary>
    private static void FillBoMandantenProperties(MandantenPropertyContainer bo, DataContainer dto)
    {
      bo.KeyValue = dto.KeyValue;
      bo.UuidValue = dto.UuidValue;
      bo.VersionStamp = dto.VersionStamp;
      // Mandant is converted to Int16, the flag and count fields to Int32, and the text fields
      // through Conversion.ToString with true as the second argument. Each conversion must match
      // the type of the container property it fills.
      if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
      if (dto.ContainsField("PlanermittlungAufBasisBitAbsatzplanung")) bo.PlanermittlungAufBasisBitAbsatzplanung = Conversion.ToInt32(dto["PlanermittlungAufBasisBitAbsatzplanung"]);
      if (dto.ContainsField("PlanermittlungAufBasisBitOffeneRV")) bo.PlanermittlungAufBasisBitOffeneRV = Conversion.ToInt32(dto["PlanermittlungAufBasisBitOffeneRV"]);
      if (dto.ContainsField("PlanermittlungAufBasisBitOffeneAftraege")) bo.PlanermittlungAufBasisBitOffeneAftraege = Conversion.ToInt32(dto["PlanermittlungAufBasisBitOffeneAftraege"]);
      if (dto.ContainsField("PlanermittlungAufBasisBitOffeneAftraegeAktion")) bo.PlanermittlungAufBasisBitOffeneAftraegeAktion = Conversion.ToInt32(dto["PlanermittlungAufBasisBitOffeneAftraegeAktion"]);
      if (dto.ContainsField("PlanermittlungAufBasisBitFertigungsbedarf")) bo.PlanermittlungAufBasisBitFertigungsbedarf = Conversion.ToInt32(dto["PlanermittlungAufBasisBitFertigungsbedarf"]);
      if (dto.ContainsField("HistorischeAbgaenge")) bo.HistorischeAbgaenge = Conversion.ToString(dto["HistorischeAbgaenge"], true);
      if (dto.ContainsField("EKBelegKennzeichen")) bo.EKBelegKennzeichen = Conversion.ToString(dto["EKBelegKennzeichen"], true);
      if (dto.ContainsField("VKBelegKennzeichen")) bo.VKBelegKennzeichen = Conversion.ToString(dto["VKBelegKennzeichen"], true);
      if (dto.ContainsField("Anzeigemodus")) bo.Anzeigemodus = Conversion.ToString(dto["Anzeigemodus"], true);
      if (dto.ContainsField("MHDausschliessen")) bo.MHDausschliessen = Conversion.ToString(dto["MHDausschliessen"], true);
      if (dto.ContainsField("WBZRahmen")) bo.WBZRahmen = Conversion.ToInt32(dto["WBZRahmen"]);
      if (dto.ContainsField("AutomatischeWbzAusWareneingang")) bo.AutomatischeWbzAusWareneingang = Conversion.ToInt32(dto["AutomatischeWbzAusWareneingang"]);
      if (dto.ContainsField("PpsWiederbeschaffungszeit")) bo.PPPSWiederbeschaffungszeit = Conversion.ToInt32(dto["PpsWiederbeschaffungszeit"]);
      if (dto.ContainsField("Planungszyklus")) bo.Planungszyklus = Conversion.ToInt32(dto["Planungszyklus"]);
      if (dto.ContainsField("WarnzeitraumBlau")) bo.WarnzeitraumBlau = Conversion.ToInt32(dto["WarnzeitraumBlau"]);
      if (dto.ContainsField("SicherheitsbestandBeruecksichtigen")) bo.SicherheitsbestandBeruecksichtigen = Conversion.ToInt32(dto["SicherheitsbestandBeruecksichtigen"]);
      if (dto.ContainsField("MindestbestandBeruecksichtigen")) bo.MindestbestandBeruecksichtigen = Conversion.ToInt32(dto["MindestbestandBeruecksichtigen"]);
      if (dto.ContainsField("Beschaffungszyklus")) bo.Beschaffungszyklus = Conversion.ToInt32(dto["Beschaffungszyklus"]);
      if (dto.ContainsField("InaktiveArtikel")) bo.InaktiveArtikel = Conversion.ToInt32(dto["InaktiveArtikel"]);
      if (dto.ContainsField("Statistikzeitraum")) bo.Statistikzeitraum = Conversion.ToInt32(dto["Statistikzeitraum"]);
      if (dto.ContainsField("StandardabweichungZeitraum")) bo.StandardabweichungZeitraum = Conversion.ToInt32(dto["StandardabweichungZeitraum"]);
      if (dto.ContainsField("StandardabweichungDatenherkunft")) bo.StandardabweichungDatenherkunft = Conversion.ToString(dto["StandardabweichungDatenherkunft"], true);
      // The ABC thresholds and PlanAusVkWachstumsFaktor go through ConversionHelper.ToDecimal;
      // every other field here uses Conversion.
      if (dto.ContainsField("AbcAnalyseArtikelA")) bo.AbcAnalyseArtikelA = ConversionHelper.ToDecimal(dto["AbcAnalyseArtikelA"]);
      if (dto.ContainsField("AbcAnalyseArtikelB")) bo.AbcAnalyseArtikelB = ConversionHelper.ToDecimal(dto["AbcAnalyseArtikelB"]);
      if (dto.ContainsField("AbcAnalyseArtikelX")) bo.AbcAnalyseArtikelX = ConversionHelper.ToDecimal(dto["AbcAnalyseArtikelX"]);
      if (dto.ContainsField("AbcAnalyseArtikelY")) bo.AbcAnalyseArtikelY = ConversionHelper.ToDecimal(dto["AbcAnalyseArtikelY"]);
      if (dto.ContainsField("AbcAnalyseVkMitRessourcen")) bo.AbcAnalyseVkMitRessourcen = Conversion.ToInt32(dto["AbcAnalyseVkMitRessourcen"]);
      if (dto.ContainsField("PlanAusVkGewichtung")) bo.PlanAusVkGewichtung = Conversion.ToString(dto["PlanAusVkGewichtung"], true);
      if (dto.ContainsField("StandortBeruecksichtigen")) bo.StandortBeruecksichtigen = Conversion.ToInt32(dto["StandortBeruecksichtigen"]);
      if (dto.ContainsField("WbzQszBeruecksichtigen")) bo.WbzQszBeruecksichtigen = Conversion.ToInt32(dto["WbzQszBeruecksichtigen"]);
      if (dto.ContainsField("PlanAusVkTrend")) bo.PlanAusVkTrend = Conversion.ToInt32(dto["PlanAusVkTrend"]);
      if (dto.ContainsField("PlanAusVkWachstumsFaktor")) bo.PlanAusVkWachstumsFaktor = ConversionHelper.ToDecimal(dto["PlanAusVkWachstumsFaktor"]);
      if (dto.ContainsField("PlanAusVkSaisonfaktorGlaetten")) bo.PlanAusVkSaisonfaktorGlaetten = Conversion.ToInt32(dto["PlanAusVkSaisonfaktorGlaetten"]);
      if (dto.ContainsField("GrundartikelAnzeigen")) bo.GrundartikelAnzeigen = Conversion.ToInt32(dto["GrundartikelAnzeigen"]);
      if (dto.ContainsField("SicherheitsbestandABCHerkunft")) bo.SicherheitsbestandABCHerkunft = Conversion.ToString(dto["SicherheitsbestandABCHerkunft"], true);
      if (dto.ContainsField("SaisonfaktorBezug")) bo.SaisonfaktorBezug = Conversion.ToString(dto["SaisonfaktorBezug"], true);
      if (dto.ContainsField("SaisonfaktorZeitraum")) bo.SaisonfaktorZeitraum = Conversion.ToString(dto["SaisonfaktorZeitraum"], true);
      if (dto.ContainsField("SaisonfaktorHerkunft")) bo.SaisonfaktorHerkunft = Conversion.ToString(dto["SaisonfaktorHerkunft"], true);
      if (dto.ContainsField("PlanAusVkHerkunft")) bo.PlanAusVkHerkunft = Conversion.ToString(dto["PlanAusVkHerkunft"], true);
      if (dto.ContainsField("TerminierungsArt")) bo.TerminierungsArt = Conversion.ToInt32(dto["TerminierungsArt"]);
      if (dto.ContainsField("AbcHerkunft")) bo.AbcHerkunft = Conversion.ToInt32(dto["AbcHerkunft"]);
      if (dto.ContainsField("PrioritaetVerwenden")) bo.PrioritaetVerwenden = Conversion.ToInt32(dto["PrioritaetVerwenden"]);
      if (dto.ContainsField("Restlaufzeit")) bo.Restlaufzeit = Conversion.ToInt32(dto["Restlaufzeit"]);
      if (dto.ContainsField("MaterialOhneFertigmeldung")) bo.MaterialOhneFertigmeldung = Conversion.ToInt32(dto["MaterialOhneFertigmeldung"]);
      if (dto.ContainsField("HerkunftWiederbeschaffungszeit")) bo.HerkunftWiederbeschaffungszeit = Conversion.ToInt32(dto["HerkunftWiederbeschaffungszeit"]);
      if (dto.ContainsField("AnzahlTageAusfuehrungszeitLoeschen")) bo.AnzahlTageAusfuehrungszeitLoeschen = Conversion.ToInt32(dto["AnzahlTageAusfuehrungszeitLoeschen"]);
    }
    #endregion
  }
}
