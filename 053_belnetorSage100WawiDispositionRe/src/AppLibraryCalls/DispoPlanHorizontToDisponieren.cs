/*
 * Copies PlanDisponierenHorizont into Disponieren for every row of one dispo set, chosen by
 * function name. PlanHorizontToDisponierenEK works on DispoArtikelEK, and
 * PlanHorizontToDisponierenPPS works on DispoArtikelPPS. In both cases DisponierenEKME becomes the
 * copied quantity divided by UmrechnungsfaktorEK, rounded to four decimals. Success, an unknown
 * name or a missing set yields an empty string; an exception yields its message.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls
{
    public class DispoPlanHorizontToDisponieren : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    case "PlanHorizontToDisponierenEK":
                        if (!Data.ContainsChild("DispoArtikelEK")) return string.Empty;
                        DataContainerSet DispoEK = Data.GetChild("DispoArtikelEK") as DataContainerSet;

                        foreach (DataContainer dc in DispoEK)
                        {
                            if (dc.ContainsField("Disponieren") && dc.ContainsField("PlanDisponierenHorizont"))
                            {
                                dc["Disponieren"] = dc["PlanDisponierenHorizont"];
                                // Example: 100 with factor 6 gives 16.6667. Rows lacking
                                // Disponieren or PlanDisponierenHorizont keep their values.
                                dc["DisponierenEKME"] = Math.Round(ConversionHelper.ToDecimal(dc["PlanDisponierenHorizont"]) / ConversionHelper.ToDecimal(dc["UmrechnungsfaktorEK"]), 4);
                            }
                        }
                        break;

                    case "PlanHorizontToDisponierenPPS":
                        if (!Data.ContainsChild("DispoArtikelPPS")) return string.Empty;

                        DataContainerSet DispoPPS = Data.GetChild("DispoArtikelPPS") as DataContainerSet;

                        foreach (DataContainer dc in DispoPPS)
                        {
                            if (dc.ContainsField("Disponieren") && dc.ContainsField("PlanDisponierenHorizont"))
                            {
                                dc["Disponieren"] = dc["PlanDisponierenHorizont"];
                                // PPS rows are handled exactly like EK rows. The code reads
                                // UmrechnungsfaktorEK and writes DisponierenEKME here too; only
                                // the source set differs.
                                dc["DisponierenEKME"] = Math.Round(ConversionHelper.ToDecimal(dc["PlanDisponierenHorizont"]) / ConversionHelper.ToDecimal(dc["UmrechnungsfaktorEK"]), 4);
                            }
                        }
                        break;
                }

                return string.Empty;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
    }
}
