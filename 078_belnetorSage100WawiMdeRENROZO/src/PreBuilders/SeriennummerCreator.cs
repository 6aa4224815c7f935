/*
 * Creates one serial number record for an MDE position reference and writes the generated number
 * back onto that reference. CreateSeriennummer takes the production order handle only from the
 * document's FaBelID and starts from the value GetSeriennummerKey returns. It then builds the item
 * with SeriennummerData.Create and asks SeriennummerGeneratorsFactory for exactly one number,
 * possibly under an overridden article rule. The final number is also stored on the
 * SeriennummerKey.
 */
namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
  using System;
  using System.Collections.Generic;
  using System.Data;
  using System.Linq;
  using belnetor.Mde;
  using belnetor.RENROZO.Seriennummern;
  using belnetor.Sage100.Integration.Data;
  using belnetor.Sage100.Wawi.Mde.Builders;
  using belnetor.Sage100.Wawi.Mde.PreBuilders;
  using belnetor.Shared.Data;
  using Renlarex.Core.Tools;
  using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
  using Renlarex.OfficeLine.Shared;
  using SeriennummerData = belnetor.RENROZO.Seriennummern.SeriennummerData;

  public partial class SeriennummerCreator : belnetor.Sage100.Wawi.Mde.PreBuilders.SeriennummerCreator
  {
    private readonly Dictionary<string, SeriennummerKey> SeriennummernKeys = new Dictionary<string, SeriennummerKey>();

    private class SeriennummerKey
    {
      public string Artikelnummer { get; set; }

      public int AuspraegungId { get; set; }

      public string SerienNrExtern { get; set; }

      public string Seriennummer { get; set; }

      /// <summary>
      /// Uses the same key shape as the charge key: "A1", 3, "S9" with no expiry give "A1::3::S9".
      /// An expiry appends only its date part.
      /// </summary>
      public static string GetKey(string artikelnummer, int auspraegungId, string seriennummerExtern, DateTime? verfallsdatum)
      {
        var result = $"{artikelnummer}::{auspraegungId}::{seriennummerExtern}";
        if (verfallsdatum != null) result += $"::{verfallsdatum.Value.Date}";
        return result;
      }
    }

    protected override belnetor.Shared.Data.SeriennummerItem CreateSeriennummer(MdeBuildBase mdeBuilder, MdeBelegPositionReferenz posRef,  MdeBelegPositionReferenzSn posRefSn)
    {
      var dbConnection = mdeBuilder.Mandant.MainDevice.RealConnection();
      var dbTransaction = mdeBuilder.Mandant.MainDevice.RealTransaction();
      var mandantId = mdeBuilder.Mandant.Id;
      var faHandle = 0;
      Beleg faBeleg = null;

      // Without a FaBelID the handle stays 0, so no machine number is looked up below.
      if (posRef.Parent.Parent.FaBelID != null)
        faHandle = posRef.Parent.Parent.FaBelID.GetValueOrDefault();

      var key = GetSeriennummerKey(mdeBuilder.Mandant, posRef, posRefSn);
      posRefSn.Seriennummer = ConversionHelper.ToString(key.Seriennummer).Trim();

      SetUserFieldsValues(posRef, posRefSn);

      // posRefSn.Charge is passed on to the new serial number record.
      var actSn = SeriennummerData.Create(dbConnection, dbTransaction, mandantId, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, ConversionHelper.ToString(posRefSn.Seriennummer).Trim(), posRefSn.Verfallsdatum, posRefSn.Charge, posRefSn.ErstelltDatum, faHandle);

      FreigabeFunctions.InitFreigabeStatus(dbConnection, dbTransaction, mandantId, posRef.Parent.ArtikelItem, actSn);
      actSn.FaBelId = faHandle;

      if (faHandle != 0)
        actSn.MaschinenNr = SeriennummerDataFunctions.GetFertigungsauftragMaschinenNr(dbConnection, dbTransaction, mandantId, faHandle);

      // faBeleg is never assigned in this method, so the cost centre and cost unit always come
      // from the article.
      actSn.Kostenstelle = !string.IsNullOrWhiteSpace(faBeleg?.Kostenstelle) ? faBeleg.Kostenstelle : posRef.Parent.ArtikelItem.Kostenstelle;
      actSn.Kostentraeger = !string.IsNullOrWhiteSpace(faBeleg?.Kostentraeger) ? faBeleg.Kostentraeger : posRef.Parent.ArtikelItem.Kostentraeger;
      if (!String.IsNullOrWhiteSpace(posRefSn.SerienNrExtern)) actSn.SerienNrExtern = posRefSn.SerienNrExtern;

      UpdateUserFields(actSn, posRef.Parent);

      //Laden und ggf. Änderung der Seriennummer Regel
      var rule = (SeriennummerRegeln?)posRef.Parent.ArtikelItem.UserDefinedFields["USER_SeriennummerRegel"].GetValue<Int16>();

      // The configured SeriennummernnummerRegel replaces the article's rule only for the
      // generation call and is put back afterwards, with a null rule restored as 0. A setting of
      // zero leaves the article untouched.
      if (SeriennummernnummerRegel != 0 && rule != (SeriennummerRegeln)SeriennummernnummerRegel)
        posRef.Parent.ArtikelItem.UserDefinedFields["USER_SeriennummerRegel"].Value = SeriennummernnummerRegel;

      //Nummerieren
      var nums = SeriennummerGeneratorsFactory.GenerateSeriennummern(dbConnection, dbTransaction, posRef.Parent.ArtikelItem, actSn, 1, mdeBuilder.SeriennummernToInsertIfNotExists.Values.ToList());
      // Exactly one number is requested, passing a copied list of the builder's
      // SeriennummernToInsertIfNotExists values. Only the first result is used, and an empty
      // result throws error 25020.
      if (!nums.Any())
        throw new OfficeLineException(25020, "Seriennummer konnte nicht erzeugt werden.");

      var act = nums.First();
      // Freigabestatus setzen auf die laut Artikel definierten Standardwerte
      FreigabeFunctions.InitFreigabeStatus(dbConnection, dbTransaction, mandantId, posRef.Parent.ArtikelItem, act);

      if (SeriennummernnummerRegel != 0 && rule != (SeriennummerRegeln)SeriennummernnummerRegel)
        posRef.Parent.ArtikelItem.UserDefinedFields["USER_SeriennummerRegel"].Value = (short)(rule.GetValueOrDefault());

      // A blank generated number leaves posRefSn with the value it took from the key.
      if (!String.IsNullOrWhiteSpace(act.Seriennummer))
      {
        posRefSn.Seriennummer = act.Seriennummer.Trim();
        posRefSn.Verfallsdatum = act.Verfallsdatum.IsValidDate() ? (DateTime?)act.Verfallsdatum : null;
        
        if (String.IsNullOrWhiteSpace(posRefSn.SerienNrExtern))
          posRefSn.SerienNrExtern = actSn.SerienNrExtern;      
      }

      // If GetSeriennummerKey returns this same object on a later call, the read of
      // key.Seriennummer at the start of the method picks up this number.
      key.Seriennummer = ConversionHelper.ToString(posRefSn.Seriennummer).Trim();
      return act;
    }
  }
}
