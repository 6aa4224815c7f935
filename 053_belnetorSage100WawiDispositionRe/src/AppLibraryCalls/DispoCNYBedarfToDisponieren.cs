/*
 * For the function name CNYBedarfToDisponieren, overwrites Disponieren on every DispoArtikelEK row
 * with BedarfCnyPeriode. It also sets DisponierenEKME to that value divided by
 * UmrechnungsfaktorEK, rounded to four decimals. Rows missing either field are skipped. Other
 * names, or no DispoArtikelEK child, give an empty string.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls
{
    public class DispoCNYBedarfToDisponieren : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    case "CNYBedarfToDisponieren":
                        if (Data.ContainsChild("DispoArtikelEK") == false) return string.Empty;
                        // Data.GetChild Extensions
                        DataContainerSet Dispo = Data.GetChild("DispoArtikelEK") as DataContainerSet;

                        foreach (DataContainer dc in Dispo)
                        {
                            if (dc.ContainsField("Disponieren") && dc.ContainsField("BedarfCnyPeriode")) {
                                dc["Disponieren"] = dc["BedarfCnyPeriode"];
                                // Example: 40 with factor 3 gives 13.3333. A zero factor throws on
                                // division, and the caller receives the exception message.
                                dc["DisponierenEKME"] = Math.Round(ConversionHelper.ToDecimal(dc["BedarfCnyPeriode"]) / ConversionHelper.ToDecimal(dc["UmrechnungsfaktorEK"]), 4);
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
