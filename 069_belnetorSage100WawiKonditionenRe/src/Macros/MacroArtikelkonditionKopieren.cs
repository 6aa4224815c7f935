/*
 * Copies an existing condition record into a new one from dialog parameters. It loads the source
 * record by ID_Alt and clones it, taking its articles along only when copyArtikel is true. It then
 * resets the ID, overwrites type, group, list, level and validity dates with the dialog values and
 * saves the result. The new ID is returned as _ID_Neu together with an _Warnungen parameter. Any
 * exception is logged and turned into a cancel carrying the exception message, and the incoming
 * parameters are handed back unchanged.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Data;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Macros
{
  public class MacroArtikelkonditionKopieren : MacroProcessBase
  {
    protected override string Name
    {
      get
      {
        return "MacroArtikelkonditionKopieren";
      }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        var connectionInfo = OfficeLineConnectionInfo.GetConnectionInfo(Context);

        // Missing parameters fall back to fixed defaults: 0 for IDs and level, the enum member
        // with value 0 for the type, null for group and list, DateTime.MinValue for dates and
        // false for copyArtikel.
        int id_alt = parameters.TryGetItem("ID_Alt")?.Value.ToInt32() ?? 0;
        int id_neu = parameters.TryGetItem("ID_Neu")?.Value.ToInt32() ?? 0;
        Constants.KonditionTyp? konditionTyp = (Constants.KonditionTyp)(parameters.TryGetItem("KonditionTyp")?.Value.ToInt16() ?? 0);
        string konditionGruppe = parameters.TryGetItem("KonditionGruppe")?.Value?.FormatUnQuoted();
        string konditionListeID = parameters.TryGetItem("KonditionListeID")?.Value?.FormatUnQuoted();
        Int16 konditionEbene = parameters.TryGetItem("Ebene")?.Value.ToInt16() ?? 0;
        // MinValue marks a missing date. The cloned dates are only replaced when
        // DateTimeHelper.IsValidDate accepts the dialog value.
        DateTime konditionGueltigBis = parameters.TryGetItem("GueltigBis")?.Value.ToDateTime() ?? DateTime.MinValue;
        DateTime konditionGueltigVon = parameters.TryGetItem("GueltigVon")?.Value.ToDateTime() ?? DateTime.MinValue;
        bool copyArtikel = parameters.TryGetItem("copyArtikel")?.Value.ToBoolean() ?? false;

        var kondItemWarnung = String.Empty;
        var returnTruncated = String.Empty;

        // An unknown source ID throws OfficeLineException 25020. The catch below converts it into
        // a cancel with that text.
        var orgData = KonditionenData.Get(this.Mandant, id_alt);
        if (orgData == null)
          throw new OfficeLineException(25020, String.Format("Datensatz (ID={0} nicht gefunden.", id_alt));

        // Klone Objekt
        var kondItem = orgData.Clone(copyArtikel);
        // The new ID is read back from this same object after saving, so the save is relied on to
        // write the assigned ID into it.
        kondItem.KonditionID = 0; // Neu anlegen!

        // Parameter vom Dialog übernehmen
        if (!String.Equals(kondItem.KonditionTyp.ToString(), konditionTyp.ToString(), StringComparison.InvariantCultureIgnoreCase))
          kondItem.KonditionTyp = konditionTyp;
        if (!String.Equals(ConversionHelper.ToString(kondItem.KonditionGruppe), ConversionHelper.ToString(konditionGruppe), StringComparison.InvariantCultureIgnoreCase))
          kondItem.KonditionGruppe = konditionGruppe;
        if (!String.Equals(ConversionHelper.ToString(kondItem.KonditionListeID), ConversionHelper.ToString(konditionListeID), StringComparison.InvariantCultureIgnoreCase))
          kondItem.KonditionListeID = konditionListeID;
        if (!String.Equals(kondItem.Ebene.ToString(), konditionEbene.ToString(), StringComparison.InvariantCultureIgnoreCase))
          kondItem.Ebene = konditionEbene;
        // Only a valid date overwrites the cloned one, so a date left empty in the dialog keeps
        // the source record's validity.
        if (DateTimeHelper.IsValidDate(konditionGueltigBis))
          kondItem.GueltigBis = konditionGueltigBis;
        if (DateTimeHelper.IsValidDate(konditionGueltigVon))
          kondItem.GueltigVon = konditionGueltigVon;

        KonditionenData.Save(this.Mandant, kondItem);

        id_neu = kondItem.KonditionID;

        NamedParameters returnParameters = new NamedParameters();
        if (!string.IsNullOrWhiteSpace(returnTruncated))
        {
          returnParameters.Add(new NamedParameter("_Warnungen", kondItemWarnung, DataTypeSimple.String));
          cancel = true;
          cancelMessage = returnTruncated;
          return returnParameters;
        }

        returnParameters.Add(new NamedParameter("_Warnungen", kondItemWarnung, DataTypeSimple.String));
        returnParameters.Add(new NamedParameter("_ID_Neu", id_neu.ToString(), DataTypeSimple.Int));
        cancel = false;
        cancelMessage = returnTruncated;
        return returnParameters;
      }
      catch(Exception ex)
      {
        TraceLog.LogException(ex);
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    /// <summary>
    /// Prepare does nothing here, and all the work happens in Execute.
    /// </summary>
    protected override void Prepare()
    {

    }
  }
}
