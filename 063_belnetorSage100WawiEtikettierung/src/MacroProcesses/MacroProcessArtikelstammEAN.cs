/*
 * Macro process with two EAN handlers for the article master, chosen by _Methode. One proposes a
 * new EAN and writes it back into _EANNummer. The other rejects an EAN that already appears in
 * abaArtikelEAN or ELBELORArtikelVarianten. New numbers come from EANFunctions, which supplies the
 * next free EAN, builds a complete number from given digits and reports a used-up number range.
 * Both handlers log and rethrow, Execute turns any exception into a cancel with its message, and
 * unknown method names do nothing.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;

using belnetor.Sage100.Integration.Logging;
using dp = belnetor.Sage100.Integration.Data.GenericDeviceDapper;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
  public class MacroProcessArtikelstammEAN : MacroProcessBase
  {
    protected override string Name
    {
      get { return "MacroProcessArtikelstammEAN"; }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        string methodName = ConversionHelper.ToString(parameters.TryGetItem("_Methode").Value);
        TraceLog.LogVerbose("BEGIN MacroProcessArtikelstammEANAutovergabe Execute::" + methodName);
        switch (methodName)
        {
          case "ArtikelstammEANAutovergabe":
            ArtikelstammEANAutovergabe(parameters, ref cancel, ref cancelMessage);
            break;
          case "ArtikelstammEANCheckExistingEANNummer":
            ArtikelstammEANCheckExistingEANNummer(parameters, ref cancel, ref cancelMessage);
            break;
          default:
            break;
        }
        return parameters;
      }
      catch (Exception ex)
      {
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    /// <summary>
    /// Writes its result back into the _EANNummer parameter; cancel is set only when the number
    /// range is full.
    /// </summary>
    private void ArtikelstammEANAutovergabe(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      TraceLog.LogVerbose("BEGIN MacroProcessArtikelstammEANAutovergabe ArtikelstammEANAutovergabe BEGIN");
      try
      {
        string artNr = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);
        string auspraegungsId = ConversionHelper.ToString(parameters.TryGetItem("_AuspraegungId").Value);
        string eanNummer = ConversionHelper.ToString(parameters.TryGetItem("_EANNummer").Value);
        string eanNummerArtStamm = ConversionHelper.ToString(parameters.TryGetItem("_EANNummerArtStamm").Value);
        // When the article master already carries an EAN, the next free EAN is moved off that
        // master EAN and off any EAN already stored for the same article and variant; otherwise
        // the next free EAN is taken as is.
        if (!string.IsNullOrWhiteSpace(eanNummerArtStamm.ToString()))
        {
          //Eingabe eines anderes EAN im Artikelstamm
          eanNummer = EANFunctions.GetNextFreeEAN(Mandant);

          if (eanNummer == eanNummerArtStamm)
          {
            // Advances the digits before the check digit by one and recomputes the whole number
            // via EANCreateComplete, so the result differs from the master EAN.
            string eanBasis = eanNummer.Left(eanNummer.Length - 1);
            // PadLeft restores leading zeros lost by long.Parse, e.g. base "000000000099" becomes
            // 100 and then "000000000100"; a trailing "1" is appended before EANCreateComplete is
            // called.
            eanNummer = (long.Parse(eanBasis) + 1).ToString().PadLeft(eanBasis.Length, '0') + ("1");
            eanNummer = EANFunctions.EANCreateComplete(eanNummer);
          }

          bool isUsedEAN = true;
          // Repeats until no row for this client, article, variant and EAN exists; each retry
          // advances the digits before the check digit by one.
          while (isUsedEAN)
          {
            // The client id and variant id are inserted as numbers, while the article number and
            // EAN are inserted as SQL string literals through SqlStrings.ToSqlString.
            string whereClauseEANPruefung = string.Format("{0} = {1} AND {2} = {3} AND {4} = {5} AND {6} = {7}"
                                          , "Mandant", this.Mandant.Id
                                          , "Artikel", SqlStrings.ToSqlString(artNr)
                                          , "AuspraegungID", ConversionHelper.ToInt32(auspraegungsId)
                                          , "EANNummer", SqlStrings.ToSqlString(eanNummer));

            // READUNCOMMITTED lets rows from uncommitted transactions also count as used.
            isUsedEAN = this.Mandant.MainDevice.GenericConnection.Lookup.RowExists("EANNummer", "abaArtikelEAN WITH(READUNCOMMITTED)", whereClauseEANPruefung);
            if (isUsedEAN)
            {
              string eanBasis = eanNummer.Left(eanNummer.Length - 1);
              eanNummer = (long.Parse(eanBasis) + 1).ToString().PadLeft(eanBasis.Length, '0') + ("1");
              eanNummer = EANFunctions.EANCreateComplete(eanNummer);
            }
          }
        }
        else
        {
          eanNummer = EANFunctions.GetNextFreeEAN(Mandant);
        }

        // The full check runs on the final proposal from either branch; when it hits, _EANNummer
        // is cleared, _EANNummernkreisIsFull is set to TRUE and the message goes back to the
        // caller.
        if (EANFunctions.EANNummernkreisIsFull(eanNummer))
        {
          eanNummer = string.Empty;
          cancel = true;
          cancelMessage = "Die max. Anzahl von zu vergebenen EAN-Nummern in diesem Nummernkreis ist erreicht.";
          parameters.TryGetItem("_EANNummernkreisIsFull").Value = "TRUE";
        }
        parameters.TryGetItem("_EANNummer").Value = eanNummer;
      }
      catch (Exception e)
      {
        belnetor.Sage100.Integration.Logging.TraceLog.LogException(e);
        // Rethrown after logging so that Execute reports the message as a cancel.
        throw e;
      }
      finally
      {
        TraceLog.LogVerbose("BEGIN MacroProcessArtikelstammEANAutovergabe ArtikelstammEANAutovergabe END");
      }
    }

    /// <summary>
    /// Prüft, ob die EAN-Nummer bereits bei einem Artikel oder einer Artikelvariante vorhanden ist.
    /// </summary>
    /// <param name="parameters"></param>
    private void ArtikelstammEANCheckExistingEANNummer(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      TraceLog.LogVerbose("BEGIN ArtikelstammEANCheckExistingEANNummer ArtikelstammEANAutovergabe BEGIN");
      try
      {
        string artNr = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);
        string auspraegungsId = ConversionHelper.ToString(parameters.TryGetItem("_AuspraegungId").Value);
        string eanNummer = ConversionHelper.ToString(parameters.TryGetItem("_EANNummer").Value);

        // The check spans the whole client, not a single article, in both the EAN table and the
        // variant table; UNION drops duplicates, so an article found in both is listed once.
        const string cmdEANPruefung = @"
SELECT Artikel FROM abaArtikelEAN WITH(READUNCOMMITTED) WHERE Mandant = @Mandant AND EANNummer = @EANNummer 
UNION 
SELECT ELBELORArtikelVarianten.Artikelnummer FROM ELBELORArtikelVarianten WITH (ReadUnCommitted) WHERE Mandant = @Mandant AND EANNummer = @EANNummer
";

        var artikel = dp.QueryString(Mandant.MainDevice, cmdEANPruefung, new { Mandant = base.Mandant.Id, EANNummer = eanNummer });

        if (artikel.Count() > 0)
        {
          //Bereits vorhanden. 
          cancel = true;
          // E.g. hits A100 and B200 give "EAN-Nummer ist bereits bei Artikel A100,B200 vorhanden";
          // with no hit, cancel and cancelMessage stay as they came in.
          cancelMessage = "EAN-Nummer ist bereits bei Artikel " + string.Join(",", artikel.Select(s => $"{s}")) + " vorhanden";
        }
      }
      catch (Exception e)
      {
        belnetor.Sage100.Integration.Logging.TraceLog.LogException(e);
        throw e;
      }
      finally
      {
        TraceLog.LogVerbose("BEGIN MacroProcessArtikelstammEANAutovergabe ArtikelstammEANAutovergabe END");
      }
    }

    protected override void Prepare()
    {
    }
  }
}
