/*
 * Copies the analysis results captured on an MDE document's charges into charge analysis records
 * during the builder's execution step. Process only stores the builder, so it must run before
 * Executing, and Prepared and Executed do nothing. Executing first builds one ChargeAnalyseItem
 * for each analysis of every charge of every position reference. Each item keeps only the value
 * fields that match the characteristic's base type and gets an evaluation computed from strings
 * made by GetSollwert and GetIstwert. Executing then writes each item, either updating a single
 * existing record that is still empty or inserting a new one.
 */
namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using belnetor.Mde;
  using belnetor.RENROZO.Chargen;
  using belnetor.Sage100.Integration.Data;
  using belnetor.Sage100.Wawi.Mde.Builders;
  using belnetor.Sage100.Wawi.Mde.PreBuilders;
  using Renlarex.Core.Tools;
  using belnetor.Sage100.Integration;

  public class ChargenAnalysen : IPreBuilder, IPreBuilderExecutable
  {
    private MdeBuildBase _mdeBuilder;

    public void Process(MdeBuildBase mdeBuilder)
    {
      _mdeBuilder = mdeBuilder;
    }

    public void Prepared()
    {
    }

    public void Executed()
    {
    }

    public void Executing()
    {
      var anas = new List<ChargeAnalyseItem>();

      foreach (var r in _mdeBuilder.VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen))
      {
        foreach (var c in r.Chargen)
        {
          foreach (var a in c.Analysen)
          {
            // The characteristic may not be found, in which case Bezeichnung and MerkmalGruppe
            // stay null.
            var anaMerkmal = AnalyseMerkmalData.Get(_mdeBuilder.Mandant.MainDevice.RealConnection(), _mdeBuilder.Mandant.MainDevice.RealTransaction(), _mdeBuilder.Mandant.Id, a.MerkmalID);

            // Numeric fields are kept only for Zahl and Datum_Zeit, text fields only for Text and
            // date fields only for Datum. Any other type leaves all three groups null.
            // AnalysenReferenz is always "EMPTY", and the sample pallet is the first pallet's
            // Versandeinheit, or null when the reference has no pallets.
            var chAna = new ChargeAnalyseItem
            {
              Mandant = a.Mandant,
              Artikelnummer = r.Parent.Artikelnummer,
              Charge = c.Charge,
              AuspraegungID = r.Parent.AuspraegungID,
              AnalysenReferenz = "EMPTY",
              MerkmalID = a.MerkmalID,
              Bezeichnung = anaMerkmal?.Bezeichnung,
              MerkmalGruppe = anaMerkmal?.MerkmalGruppe,
              IstwertNum = a.Type == (Int16)AnalyseMerkmalBasetypes.Zahl || a.Type == (Int16)AnalyseMerkmalBasetypes.Datum_Zeit ? a.IstwertNum : null,
              SollwertNum = a.Type == (Int16)AnalyseMerkmalBasetypes.Zahl || a.Type == (Int16)AnalyseMerkmalBasetypes.Datum_Zeit ? a.SollwertNum : null,
              ToleranzAbsolutMinNum = a.Type == (Int16)AnalyseMerkmalBasetypes.Zahl || a.Type == (Int16)AnalyseMerkmalBasetypes.Datum_Zeit ? a.ToleranzAbsolutMinNum : null,
              ToleranzAbsolutMaxNum = a.Type == (Int16)AnalyseMerkmalBasetypes.Zahl || a.Type == (Int16)AnalyseMerkmalBasetypes.Datum_Zeit ? a.ToleranzAbsolutMaxNum : null,
              IstwertText = a.Type == (Int16)AnalyseMerkmalBasetypes.Text ? a.IstwertText : null,
              SollwertText = a.Type == (Int16)AnalyseMerkmalBasetypes.Text ? a.SollwertText : null,
              ToleranzAbsolutMinText = a.Type == (Int16)AnalyseMerkmalBasetypes.Text ? a.ToleranzAbsolutMinText : null,
              ToleranzAbsolutMaxText = a.Type == (Int16)AnalyseMerkmalBasetypes.Text ? a.ToleranzAbsolutMaxText : null,
              IstwertDate = a.Type == (Int16)AnalyseMerkmalBasetypes.Datum ? a.IstwertDate : null,
              SollwertDate = a.Type == (Int16)AnalyseMerkmalBasetypes.Datum ? a.SollwertDate : null,
              ToleranzAbsolutMinDate = a.Type == (Int16)AnalyseMerkmalBasetypes.Datum ? a.ToleranzAbsolutMinDate : null,
              ToleranzAbsolutMaxDate = a.Type == (Int16)AnalyseMerkmalBasetypes.Datum ? a.ToleranzAbsolutMaxDate : null,
              Bemerkungen = a.Bemerkungen,
              Bearbeiter = a.Bearbeiter,
              Datum = a.Datum,
              StatusBearbeiter = _mdeBuilder.Mandant.GetMitarbeiternummer(_mdeBuilder.Mandant.Benutzer.Name),
              StatusDatum = DateTime.Now,
              ProbenPalette = r.Paletten.Any() ? ConversionHelper.ToString(r.Paletten[0].Versandeinheit) : null
            };

            // The evaluation is computed from the type-filtered values, before the fallbacks below
            // are applied.
            chAna.Bewertung = ChargeAnalyseData.GetAnalysemerkmalBewertung(_mdeBuilder.Mandant.MainDevice.RealConnection(), _mdeBuilder.Mandant.MainDevice.RealTransaction(), _mdeBuilder.Mandant.Id, chAna, GetSollwert(chAna, a), GetIstwert(chAna, a));
            // These fallbacks copy the generic Istwert, Sollwert and tolerance values into the
            // numeric fields whenever the source's numeric ones are null, for every type. Because
            // they run after the evaluation, the evaluation never sees these values.
            if (a.Istwert != null && a.IstwertNum == null)
              chAna.IstwertNum = a.Istwert;
            if (a.Sollwert != null && a.SollwertNum == null)
              chAna.SollwertNum = a.Sollwert;
            if (a.ToleranzAbsolutMin != null && a.ToleranzAbsolutMinNum == null)
              chAna.ToleranzAbsolutMinNum = a.ToleranzAbsolutMin;
            if (a.ToleranzAbsolutMax != null && a.ToleranzAbsolutMaxNum == null)
              chAna.ToleranzAbsolutMaxNum = a.ToleranzAbsolutMax;
            anas.Add(chAna);
          }
        }
      }

      // Existing records count as a match only when their actual value is empty in text, date and
      // number form. Exactly one such record with a positive AnalysenID is updated under that id.
      // No match, two or more matches, or a null list all lead to an insert; for example, two open
      // records for the same charge and characteristic result in a third.
      foreach (var chAna in anas)
      {
        var x = ChargeAnalyseData.GetList(_mdeBuilder.Mandant.MainDevice.RealConnection(), _mdeBuilder.Mandant.MainDevice.RealTransaction(), _mdeBuilder.Mandant.Id, chAna.Artikelnummer, chAna.AuspraegungID, chAna.Charge, chAna.MerkmalID);
        var tmp = x != null ? x.Where(b => String.IsNullOrEmpty(b.IstwertText) && b.IstwertDate == null && b.IstwertNum == null).ToList() : null;
        var found = tmp?.Count == 1 ? tmp[0] : null;

        if (found?.AnalysenID > 0)
        {
          chAna.AnalysenID = found.AnalysenID;
          ChargeAnalyseData.Update(_mdeBuilder.Mandant.MainDevice.RealConnection(), _mdeBuilder.Mandant.MainDevice.RealTransaction(), chAna);
        }
        else
          ChargeAnalyseData.Insert(_mdeBuilder.Mandant.MainDevice.RealConnection(), _mdeBuilder.Mandant.MainDevice.RealTransaction(), chAna);
      }
    }

    /// <summary>
    /// Turns the target value into the string passed to the evaluation. Zahl goes through
    /// ConversionHelper.ToInt16, so only a whole number is passed. Datum_Zeit uses the number's
    /// default text, Datum uses a two-digit day and month and a four-digit year separated by dots,
    /// and Text is passed unchanged. Null values and unknown types give null.
    /// </summary>
    private static string GetSollwert(ChargeAnalyseItem chAna, MdeBelegPositionReferenzChAnalyse an)
    {
      switch (an.Type)
      {
        case (Int16)AnalyseMerkmalBasetypes.Zahl:
          return chAna.SollwertNum != null ? ConversionHelper.ToInt16(chAna.SollwertNum.Value).ToString() : null;
        case (Int16)AnalyseMerkmalBasetypes.Datum_Zeit:
          return chAna.SollwertNum?.ToString();
        case (Int16)AnalyseMerkmalBasetypes.Datum:
          return chAna.SollwertDate?.ToString("dd.MM.yyyy");
        case (Int16)AnalyseMerkmalBasetypes.Text:
          return chAna.SollwertText;
      }

      return null;
    }

    /// <summary>
    /// Applies the same conversion as GetSollwert to the actual value.
    /// </summary>
    private static string GetIstwert(ChargeAnalyseItem chAna, MdeBelegPositionReferenzChAnalyse an)
    {
      switch (an.Type)
      {
        case (Int16)AnalyseMerkmalBasetypes.Zahl:
          return chAna.IstwertNum != null ? ConversionHelper.ToInt16(chAna.IstwertNum.Value).ToString() : null;
        case (Int16)AnalyseMerkmalBasetypes.Datum_Zeit:
          return chAna.IstwertNum?.ToString();
        case (Int16)AnalyseMerkmalBasetypes.Datum:
          return chAna.IstwertDate?.ToString("dd.MM.yyyy");
        case (Int16)AnalyseMerkmalBasetypes.Text:
          return chAna.IstwertText;
      }

      return null;
    }
  }
}
