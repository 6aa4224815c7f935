/*
 * For the function name "BetriebsferienBedarfToDisponieren", copies BedarfBetriebsferien into
 * Disponieren for each row of the DispoArtikelEK child set. It also sets DisponierenEKME to that
 * quantity divided by UmrechnungsfaktorEK, rounded to four places. Other function names and a
 * missing child set do nothing. Success is an empty string, and any exception comes back as its
 * message.
 */
using Renlarex.OfficeLine.Shared.ClientActions;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.ClientLibraryExecute
{
    public class DispoBetriebsferienBedarfToDisponieren : ClientLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {

                    case "BetriebsferienBedarfToDisponieren":
                        {
                            if (!Data.ContainsChild("DispoArtikelEK"))
                                return string.Empty;

                            Renlarex.Core.Data.DataContainerSet ekDatenContainerSet = Data.GetChild("DispoArtikelEK") as Renlarex.Core.Data.DataContainerSet;

                            foreach (Renlarex.Core.Data.DataContainer artikelDC in ekDatenContainerSet)
                            {
                                // Rows lacking Disponieren or BedarfBetriebsferien are skipped
                                // unchanged.
                                if (artikelDC.ContainsField("Disponieren") && artikelDC.ContainsField("BedarfBetriebsferien"))
                                {
                                    artikelDC["Disponieren"] = artikelDC["BedarfBetriebsferien"];
                                    // For example, 25 / 12 = 2.08333 rounds to 2.0833. A zero
                                    // factor throws DivideByZeroException, which ends the loop and
                                    // leaves earlier rows already changed.
                                    artikelDC["DisponierenEKME"] = System.Math.Round(Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["BedarfBetriebsferien"]) / Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["UmrechnungsfaktorEK"]), 4);
                                }
                            }
                        }
                        break;
                }
                return string.Empty;
            }
            catch (System.Exception ex)
            {
                return ex.Message;
            }
        }
    }
}
