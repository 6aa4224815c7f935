/*
 * Copies PlanDisponierenHorizont into Disponieren, row by row, in one of two child sets chosen by
 * the function name: DispoArtikelEK for "PlanHorizontToDisponierenEK" and DispoArtikelPPS for
 * "PlanHorizontToDisponierenPPS". Each changed row also gets DisponierenEKME as the copied
 * quantity divided by UmrechnungsfaktorEK, rounded to four places. An unknown name or a missing
 * child set changes nothing and returns an empty string. Exceptions are caught and their message
 * returned.
 */
using Renlarex.OfficeLine.Shared.ClientActions;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.ClientLibraryExecute
{
    public class DispoPlanHorizontToDisponieren : ClientLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {

                    case "PlanHorizontToDisponierenEK":
                        {
                            if (!Data.ContainsChild("DispoArtikelEK"))
                                return string.Empty;

                            Renlarex.Core.Data.DataContainerSet ekDatenContainerSet = Data.GetChild("DispoArtikelEK") as Renlarex.Core.Data.DataContainerSet;

                            foreach (Renlarex.Core.Data.DataContainer artikelDC in ekDatenContainerSet)
                            {
                                // Rows without Disponieren or PlanDisponierenHorizont are left as
                                // they are.
                                if (artikelDC.ContainsField("Disponieren") && artikelDC.ContainsField("PlanDisponierenHorizont"))
                                {
                                    artikelDC["Disponieren"] = artikelDC["PlanDisponierenHorizont"];
                                    // For example, 100 / 12 = 8.3333. A zero factor throws, and
                                    // the loop stops with earlier rows already changed.
                                    artikelDC["DisponierenEKME"] = System.Math.Round(Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["PlanDisponierenHorizont"]) / Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["UmrechnungsfaktorEK"]), 4);
                                }
                            }
                        }
                        break;

                    // This case uses the same field names as the EK case, including
                    // UmrechnungsfaktorEK and DisponierenEKME.
                    case "PlanHorizontToDisponierenPPS":
                        {
                            if (!Data.ContainsChild("DispoArtikelPPS"))
                                return string.Empty;

                            // The local keeps the name ekDatenContainerSet but holds the
                            // DispoArtikelPPS set.
                            Renlarex.Core.Data.DataContainerSet ekDatenContainerSet = Data.GetChild("DispoArtikelPPS") as Renlarex.Core.Data.DataContainerSet;

                            foreach (Renlarex.Core.Data.DataContainer artikelDC in ekDatenContainerSet)
                            {
                                if (artikelDC.ContainsField("Disponieren") && artikelDC.ContainsField("PlanDisponierenHorizont"))
                                {
                                    artikelDC["Disponieren"] = artikelDC["PlanDisponierenHorizont"];
                                    // The result is rounded to four places, so 9 / 4 gives 2.25.
                                    artikelDC["DisponierenEKME"] = System.Math.Round(Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["PlanDisponierenHorizont"]) / Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["UmrechnungsfaktorEK"]), 4);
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
