/*
 * Decides whether charge-analysis entry should open for a document line and writes the decision to
 * "_ValidateOpen". The four control keys must all be present, and a manual entry forces the result
 * to true. Otherwise BelegartHelper returns the setting for the document type code (_Kennzeichen)
 * and the entry mode (Erfassungsart). Ausschalten yields false, and ArtikelAbhaengig defers to a
 * user-defined flag on the article named in _Artikelnummer. Any other setting yields true. Errors,
 * including a missing article, become a cancel carrying the exception message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.RENROZO.Helper;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
  public class ValidateBelegartChargenAnalysen : MacroProcessBase
  {
    #region properties

    protected override string Name => "ValidateBelegartChargenAnalysen";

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

        // Each key must exist even though the incoming _ValidateOpen value is never read, because
        // it is always overwritten below.
        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_Kennzeichen"))
          throw new ArgumentNullException("Kennzeichen");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_Erfassungsart"))
          throw new ArgumentNullException("Erfassungsart");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_IstManuell"))
          throw new ArgumentNullException("IstManuell");

        if (!((IEnumerable<NamedParameter>) parameters).Any<NamedParameter>(p => p.Name == "_ValidateOpen"))
          throw new ArgumentNullException("ValidateOpen");

        // With a manual entry no setting or article is consulted, and the result is true.
        if (parameters.TryGetItem("_IstManuell").Value.ToBoolean())
        {
          parameters.SetParameter("_ValidateOpen", true);
          return parameters;
        }

        string kennzeichen = ConversionHelper.ToString(parameters.TryGetItem("_Kennzeichen").Value);
        // The entry mode is read as an Int16 and cast to the enum without a range check.
        Erfassungsart erfassungsart = (Erfassungsart)parameters.TryGetItem("_Erfassungsart").Value.ToInt16();

        var poppupAbfrage = BelegartHelper.ChargenAnalysenErfassung(Mandant, kennzeichen, erfassungsart);

        // Every setting other than Ausschalten starts as open.
        var isOpen = poppupAbfrage != EnumsRenrozo.ChargeAnalyseAbfrage.Ausschalten;

        // Only the ArtikelAbhaengig setting replaces that first answer with a per-article flag.
        if (isOpen && poppupAbfrage == EnumsRenrozo.ChargeAnalyseAbfrage.ArtikelAbhaengig)
        {
          // _Artikelnummer is read only in this branch and is not among the keys checked above.
          var artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);
          // The article is loaded through the Mandant's main connection and its current
          // transaction. A null result throws OfficeLineException 25020, which the catch turns
          // into the message "Artikel <nummer> nicht gefunden.".
          var artikelItem = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelnummer, true)
                      ?? throw new OfficeLineException(25020,
                                      $"Artikel {artikelnummer} nicht gefunden.");

          // A purchase delivery note (Erfassungsart_Lieferschein_Einkauf) reads
          // USER_MitChargenAnalysenEK. Every other entry mode reads USER_MitChargenAnalysenVK.
          var usrUebernahmeFeldName = erfassungsart == Erfassungsart.Erfassungsart_Lieferschein_Einkauf ? "USER_MitChargenAnalysenEK" : "USER_MitChargenAnalysenVK";

          isOpen = artikelItem.UserDefinedFields[usrUebernahmeFeldName].Value.ToBoolean();
        }

        parameters.SetParameter("_ValidateOpen", isOpen);

        return parameters;
      }
      catch (Exception ex)
      {
        // Failures cancel the macro and leave _ValidateOpen as it was before the failing step.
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
