/*
 * Creates one charge (batch) record for an MDE position reference and writes the final number back
 * onto that reference. CreateCharge works out the production order handle and may seed the charge
 * from the order's template field. It then starts from the value GetChargeKey returns, builds the
 * item with ChargeData.Create and fills in order and cost data. ChargeGeneratorsFactory numbers
 * the item, possibly under an overridden article rule, and the final number is also stored on the
 * ChargeKey.
 */
namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
  using System;
  using System.Collections.Generic;
  using System.Data;
  using System.Linq;
  using belnetor.Mde;
  using belnetor.RENROZO.Chargen;
  using belnetor.Sage100.Integration.Data;
  using belnetor.Sage100.Wawi.Mde.Builders;
  using belnetor.Sage100.Wawi.Mde.PreBuilders;
  using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
  using belnetor.Shared.Data;
  using Renlarex.Core.Tools;
  using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
  using Renlarex.OfficeLine.Shared;
  using ChargeData = belnetor.RENROZO.Chargen.ChargeData;
  using ChargeGeneratorsFactory = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.ChargeGeneratorsFactory;

  public partial class ChargeCreator : belnetor.Sage100.Wawi.Mde.PreBuilders.ChargeCreator
  {
    private readonly Dictionary<string, ChargeKey> ChargenKeys = new Dictionary<string, ChargeKey>();

    private class ChargeKey
    {
      public string Artikelnummer { get; set; }

      public int AuspraegungId { get; set; }

      public string ChargeExtern { get; set; }

      public string Charge { get; set; }

      /// <summary>
      /// Joins article number, variant id and external charge with "::" and appends only the
      /// calendar date of an expiry, so two times on the same day give the same key. Example: "A1",
      /// 3, "X7" with no expiry give "A1::3::X7". A null external charge leaves the last part
      /// empty.
      /// </summary>
      public static string GetKey(string artikelnummer, int auspraegungId, string chargeExtern, DateTime? verfallsdatum)
      {
        var result = $"{artikelnummer}::{auspraegungId}::{chargeExtern}";
        if (verfallsdatum != null) result += $"::{verfallsdatum.Value.Date}";
        return result;
      }
    }

    protected override belnetor.Shared.Data.ChargeItem CreateCharge(MdeBuildBase mdeBuilder, MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzCh posRefCh)
    {
      var dbConnection = mdeBuilder.Mandant.MainDevice.RealConnection();
      var dbTransaction = mdeBuilder.Mandant.MainDevice.RealTransaction();
      var mandantId = mdeBuilder.Mandant.Id;
      var faHandle = 0;
      Beleg faBeleg = null;

      if (mdeBuilder is Mde.Builders.IMdeBuildEnginePps mdeBuildEnginePps)
      {
        // A missing reference id becomes 0, and the flag is true only for "GF2" documents. If no
        // order is found, faHandle stays 0 and the FaBelID fallback below is not tried.
        faBeleg = mdeBuildEnginePps.FaBelegManager.GetFaBeleg(mdeBuildEnginePps.Mandant, posRef.ReferenzBelID.GetValueOrDefault(), mdeBuilder.Beleg.Belegkennzeichen == "GF2");

        if (faBeleg != null)
        {
          faHandle = faBeleg.BelegHandle;
          // Only when no charge is defined does a non-blank USER_ChargePalVorlage of the order go
          // onto posRefCh, and this happens before GetChargeKey reads the reference.
          if (!posRefCh.ChargeDefined)
          {
            var chargeVorlage = ConversionHelper.ToString(faBeleg.UserDefinedFields["USER_ChargePalVorlage"].Value);
            if (!String.IsNullOrWhiteSpace(chargeVorlage))
              posRefCh.Charge = chargeVorlage.Trim();
          }
        }
      }
      else if (posRef.Parent.Parent.FaBelID != null)
        faHandle = posRef.Parent.Parent.FaBelID.GetValueOrDefault();

      var key = GetChargeKey(mdeBuilder.Mandant, posRef, posRefCh);
      posRefCh.Charge = ConversionHelper.ToString(key.Charge).Trim();

      SetUserFieldsValues(posRef, posRefCh);
      //Anlegen
      var actCh = ChargeData.Create(dbConnection, dbTransaction, mandantId, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, ConversionHelper.ToString(posRefCh.Charge).Trim(), posRefCh.Verfallsdatum, posRefCh.ErstelltDatum, faHandle);

      FreigabeFunctions.InitFreigabeStatus(dbConnection, dbTransaction, mandantId, posRef.Parent.ArtikelItem, actCh);
      actCh.FaBelId = faHandle;

      if (faHandle != 0)
        actCh.MaschinenNr = ChargeDataFunctions.GetFertigungsauftragMaschinenNr(dbConnection, dbTransaction, mandantId, faHandle);

      // When there is no order, or the order's value is blank, the cost centre and cost unit come
      // from the article.
      actCh.Kostenstelle = !string.IsNullOrWhiteSpace(faBeleg?.Kostenstelle) ? faBeleg.Kostenstelle : posRef.Parent.ArtikelItem.Kostenstelle;
      actCh.Kostentraeger = !string.IsNullOrWhiteSpace(faBeleg?.Kostentraeger) ? faBeleg.Kostentraeger : posRef.Parent.ArtikelItem.Kostentraeger;
      if (!String.IsNullOrWhiteSpace(posRefCh.ChargeExtern)) actCh.ChargeExtern = posRefCh.ChargeExtern;

      UpdateUserFields(actCh, posRef.Parent);

      //Laden und ggf. Änderung der Chargennummer Regel
      var rule = (ChargennummerRegeln?)posRef.Parent.ArtikelItem.UserDefinedFields["USER_ChargennummerRegel"].GetValue<Int16>();

      // The configured ChargennummerRegel replaces the article's rule only around the
      // GenerateCharge call and is put back afterwards, with a null rule restored as 0. A setting
      // of zero leaves the article untouched.
      if (ChargennummerRegel != 0 && rule != (ChargennummerRegeln)ChargennummerRegel)
        posRef.Parent.ArtikelItem.UserDefinedFields["USER_ChargennummerRegel"].Value = ChargennummerRegel;

      //Nummerieren
      var act = ChargeGeneratorsFactory.GenerateCharge(mdeBuilder.Mandant, posRef.Parent.ArtikelItem, actCh, mdeBuilder.ChargenToInsertIfNotExists.Values.ToList());

      // GenerateCharge receives a copied list of the builder's ChargenToInsertIfNotExists values.
      // A null result aborts with error 25020.
      if (act == null)
        throw new OfficeLineException(25020, "Charge konnte nicht erzeugt werden.");

      // Freigabestatus setzen auf die laut Artikel definierten Standardwerte
      FreigabeFunctions.InitFreigabeStatus(dbConnection, dbTransaction, mandantId, posRef.Parent.ArtikelItem, act);

      if (ChargennummerRegel != 0 && rule != (ChargennummerRegeln)ChargennummerRegel)
        posRef.Parent.ArtikelItem.UserDefinedFields["USER_ChargennummerRegel"].Value = (short)(rule.GetValueOrDefault());

      // A blank generated number leaves posRefCh with the value it took from the key.
      if (!String.IsNullOrWhiteSpace(act.Charge))
      {
        posRefCh.Charge = act.Charge.Trim();
        posRefCh.Verfallsdatum = act.Verfallsdatum.IsValidDate() ? (DateTime?)act.Verfallsdatum : null;
        if (String.IsNullOrWhiteSpace(posRefCh.ChargeExtern)) posRefCh.ChargeExtern = actCh.ChargeExtern;
      }
      
      // If GetChargeKey returns this same object on a later call, the read of key.Charge at the
      // start of the method picks up this number.
      key.Charge = ConversionHelper.ToString(posRefCh.Charge).Trim();

      return act;
    }
  }
}
