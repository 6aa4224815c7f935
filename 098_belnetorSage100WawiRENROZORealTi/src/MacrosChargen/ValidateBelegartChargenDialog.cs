/*
 * Decides whether the charge dialog should open for a document line and writes the decision to
 * "_ValidateOpen". All four control keys must be present, and a manual entry forces true.
 * Otherwise the dialog opens only when two tests pass. First, BelegartHelper.ChargenDialogShow
 * must allow it for the document type code and the entry mode. Second, the article in
 * _Artikelnummer must be charge-tracked and not a third-party service. A missing article or any
 * other exception becomes a cancel carrying its message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Shared.Data;
using belnetor.Sage100.Wawi.RENROZO.Helper;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Data;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
  public class ValidateBelegartChargenDialog : MacroProcessBase
  {
    #region properties

    protected override string Name => "ValidateBelegartChargenDialog";

    #endregion

    protected override NamedParameters Execute(
      NamedParameters parameters,
      ref bool cancel,
      ref string cancelMessage)
    {
      try
      {
        cancel = false;
        cancelMessage = string.Empty;

        // Each key must exist even though the incoming _ValidateOpen value is always overwritten.
        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_Kennzeichen"))
          throw new ArgumentNullException("Kennzeichen");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_Erfassungsart"))
          throw new ArgumentNullException("Erfassungsart");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_IstManuell"))
          throw new ArgumentNullException("IstManuell");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_ValidateOpen"))
          throw new ArgumentNullException("ValidateOpen");

        // A manual entry opens the dialog without any document-type or article check.
        if (parameters.TryGetItem("_IstManuell").Value.ToBoolean())
        {
          parameters.SetParameter("_ValidateOpen", true);
          return parameters;
        }

        string kennzeichen = ConversionHelper.ToString(parameters.TryGetItem("_Kennzeichen").Value);
        Erfassungsart erfassungsart = (Erfassungsart) parameters.TryGetItem("_Erfassungsart").Value.ToInt16();

        // The article is loaded only when the document-type setting allows the dialog, so a false
        // answer here skips the database read.
        bool isOpen = BelegartHelper.ChargenDialogShow(Mandant, kennzeichen, erfassungsart);

        if (isOpen)
        {
          // _Artikelnummer is not among the keys checked above and is read only here.
          var artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);
          // The article is loaded through the Mandant's main connection and transaction. A missing
          // article throws OfficeLineException 25020, which the catch turns into a cancel.
          var artikelItem = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelnummer, true)
                      ?? throw new OfficeLineException(25020,
                                      $"Artikel {artikelnummer} nicht gefunden.");

          // Any nonzero Chargenpflicht counts as charge-tracked. For example, Chargenpflicht 1
          // with IstFremdleistung false opens the dialog, while Chargenpflicht 0 or
          // IstFremdleistung true closes it.
          isOpen = artikelItem.Chargenpflicht != 0 && !artikelItem.IstFremdleistung;
        }

        parameters.SetParameter("_ValidateOpen", isOpen);

        return parameters;
      }
      catch (Exception ex)
      {
        // Failures cancel the macro instead of propagating to the caller.
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    protected override void Prepare()
    {
    }
  }
}
