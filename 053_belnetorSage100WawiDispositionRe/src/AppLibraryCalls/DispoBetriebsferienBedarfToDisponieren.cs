/*
 * For the function name BetriebsferienBedarfToDisponieren, copies each DispoArtikelEK row's
 * BedarfBetriebsferien into Disponieren and sets DisponierenEKME to that quantity divided by
 * UmrechnungsfaktorEK, rounded to four decimals. Rows lacking Disponieren or BedarfBetriebsferien
 * are left untouched. Any other function name, or a missing DispoArtikelEK child, returns an empty
 * string and changes nothing.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls
{
    public class DispoBetriebsferienBedarfToDisponieren : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    case "BetriebsferienBedarfToDisponieren":
                        if (Data.ContainsChild("DispoArtikelEK") == false) return string.Empty;
                        // Data.GetChild Extensions
                        DataContainerSet Dispo = Data.GetChild("DispoArtikelEK") as DataContainerSet;

                        foreach (DataContainer dc in Dispo)
                        {
                            if (dc.ContainsField("Disponieren") && dc.ContainsField("BedarfBetriebsferien")) {
                                dc["Disponieren"] = dc["BedarfBetriebsferien"];
                                // Example: 25 / 12 = 2.08333… is stored as 2.0833. A factor of 0
                                // makes the decimal division throw, and the catch then returns
                                // that exception's message instead of an empty string.
                                dc["DisponierenEKME"] = Math.Round(ConversionHelper.ToDecimal(dc["BedarfBetriebsferien"]) / ConversionHelper.ToDecimal(dc["UmrechnungsfaktorEK"]), 4);
                            }
                        }
                        break;
                }

                return string.Empty;
            }
            catch (Exception e)
            {

                return e.Message;
            }
        }
    }
}
