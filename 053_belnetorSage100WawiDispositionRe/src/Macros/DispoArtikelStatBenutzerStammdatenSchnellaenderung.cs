/*
 * Quick-edits one field across all changed statistic rows of a user. The field name, a type tag
 * and one value per possible type arrive as parameters, and reflection writes the matching value
 * into every row. Each row is then saved in the Mandant's current transaction. Editing the article
 * number also writes the integer value into the variant id field. Optionally, the data is
 * afterwards pushed into the article master. Failures, including a field name that matches no
 * property, end up in the cancel flag and message.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;

using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

using belnetor.Disposition;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
  public class DispoArtikelStatBenutzerStammdatenSchnellaenderung : MacroProcessBase
  {
    protected override string Name { get { return "DispoArtikelStatBenutzerStammdatenSchnellaenderung"; } }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        // Only user, field and type are checked here. All value parameters are still read below,
        // but only the one that matches pTyp is used.
        if (!parameters.Any(p => p.Name == "_Benutzer")) throw new ArgumentNullException("_Benutzer");
        if (!parameters.Any(p => p.Name == "pFeld")) throw new ArgumentNullException("Feld");
        if (!parameters.Any(p => p.Name == "pTyp")) throw new ArgumentNullException("Typ");
        string benutzer = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer").Value);
        string feld = ConversionHelper.ToString(parameters.TryGetItem("pFeld").Value);
        string typ = ConversionHelper.ToString(parameters.TryGetItem("pTyp").Value);
        bool wertUebernahmeArtikelstamm = ConversionHelper.ToBoolean(parameters.TryGetItem("pUebernahmeArtikelstamm")?.Value);
        bool wertBoolean = ConversionHelper.ToBoolean(parameters.TryGetItem("pWertBoolean").Value);
        DateTime wertDate = ConversionHelper.ToDateTime(parameters.TryGetItem("pWertDate").Value);
        decimal wertDecimal = ConversionHelper.ToDecimal(parameters.TryGetItem("pWertDecimal").Value, true);
        int wertInteger = ConversionHelper.ToInt32(parameters.TryGetItem("pWertInteger").Value);
        string wertString = ConversionHelper.ToString(parameters.TryGetItem("pWertString").Value);

        //für die gleiche Benutzer
        IEnumerable<DisArtikelStatistikBenutzer> artStatBenutzerList = DisArtikelStatistikBenutzerData.GetGeaendertBenutzer(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, benutzer);
        artStatBenutzerList = this.Fill(artStatBenutzerList, feld, typ, wertBoolean, wertDate, wertDecimal, wertInteger, wertString);
        // When the statistic article number is edited, a second pass writes pWertInteger into
        // StatistikAuspraegungId. Forcing the type to Integer makes Fill use its Int16/Int32
        // branch for that pass.
        if(feld == "StatistikArtikelnummer")
        {
          feld = "StatistikAuspraegungId";
          typ = "Integer";
          artStatBenutzerList = this.Fill(artStatBenutzerList, feld, typ, wertBoolean, wertDate, wertDecimal, wertInteger, wertString);
        }          
        // Every row returned for the user is saved, including rows whose field already held the
        // new value.
        artStatBenutzerList.ToList().ForEach(p => DisArtikelStatistikBenutzerData.Save(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), p));
        
        // Daten auch in die Artikelstamm übernehmen
        if (wertUebernahmeArtikelstamm)
          belnetor.Sage100.Wawi.Disposition.BusinessProcess.DisArtikelStatistikBenutzer.SaveToStammdaten(Mandant, Mandant.Id, benutzer);

        cancel = false;
        cancelMessage = string.Empty;
        return parameters;
      }
      catch (Exception ex)
      {
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    protected override void Prepare()
    {
    }

    /// <summary>
    /// Sets property feld on each item to the value selected by typ. The property is looked up
    /// once, by exact case-sensitive name among the public properties of T. The same sequence is
    /// returned, cast back to the row type. If feld matches nothing, fieldProp is null and the
    /// first item throws. A typ outside the switch leaves every item untouched.
    /// </summary>
    private IEnumerable<DisArtikelStatistikBenutzer> Fill<T>(IEnumerable<T> artStatBenutzerList, string feld, string typ, bool wertBoolean, DateTime wertDate, decimal wertDecimal, int wertInteger, string wertString)
    {
      Type objectType = typeof(T);
      PropertyInfo fieldProp = objectType.GetProperties().FirstOrDefault(p => p.Name == feld);
      foreach (T t in artStatBenutzerList)
      {
        switch (typ)
        {
          case "Boolean":
            // Booleans are stored as shorts: true becomes -1 rather than 1, and false becomes 0.
            fieldProp.SetValue(t, ConversionHelper.ToInt16(wertBoolean) == 1 ? (short)-1 : (short)0);
            break;
          case "Date":
            fieldProp.SetValue(t, wertDate);
            break;
          case "Decimal":
            fieldProp.SetValue(t, wertDecimal);
            break;
          case "Integer":
            // The integer is written only into Int16 or Int32 properties, nullable or not. A
            // property of any other type is left as it was.
            if (fieldProp.PropertyType == typeof(Int16) || fieldProp.PropertyType == typeof(Int16?)) fieldProp.SetValue(t, ConversionHelper.ToInt16(wertInteger));
            if (fieldProp.PropertyType == typeof(Int32) || fieldProp.PropertyType == typeof(Int32?)) fieldProp.SetValue(t, wertInteger);
            break;
          case "String":
            fieldProp.SetValue(t, wertString);
            break;
        }
      };
      // Both calls pass DisArtikelStatistikBenutzer rows, so the cast hands back the items that
      // were just modified.
      return (IEnumerable<DisArtikelStatistikBenutzer>)artStatBenutzerList;
    }
  }
}
