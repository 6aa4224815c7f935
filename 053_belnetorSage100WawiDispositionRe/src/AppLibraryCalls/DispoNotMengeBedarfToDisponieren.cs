/*
 * For the function name NotMengeBedarfToDisponieren, sets Disponieren on each DispoArtikelEK row
 * to NotMenge. It also sets DisponierenEKME to NotMenge divided by UmrechnungsfaktorEK, rounded to
 * four decimals. A row needs both Disponieren and NotMenge to be changed. An unknown name or an
 * absent set returns an empty string.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls
{
    public class DispoNotMengeBedarfToDisponieren : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    case "NotMengeBedarfToDisponieren":
                        if (Data.ContainsChild("DispoArtikelEK") == false) return string.Empty;
                        // Data.GetChild Extensions
                        DataContainerSet Dispo = Data.GetChild("DispoArtikelEK") as DataContainerSet;

                        foreach (DataContainer dc in Dispo)
                        {
                            if (dc.ContainsField("Disponieren") && dc.ContainsField("NotMenge")) {
                                dc["Disponieren"] = dc["NotMenge"];
                                // Example: NotMenge 7 with factor 4 gives 1.75. A zero factor
                                // throws, and the catch turns that into the returned message.
                                dc["DisponierenEKME"] = Math.Round(ConversionHelper.ToDecimal(dc["NotMenge"]) / ConversionHelper.ToDecimal(dc["UmrechnungsfaktorEK"]), 4);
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
