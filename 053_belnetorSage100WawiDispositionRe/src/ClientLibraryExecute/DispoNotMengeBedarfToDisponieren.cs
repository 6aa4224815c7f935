/*
 * For the function name "NotMengeBedarfToDisponieren", sets Disponieren to NotMenge for each row
 * of the DispoArtikelEK child set. It also sets DisponierenEKME to NotMenge divided by
 * UmrechnungsfaktorEK, rounded to four places. An empty string means success or nothing to do, and
 * otherwise the exception message is returned.
 */
using Renlarex.OfficeLine.Shared.ClientActions;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.ClientLibraryExecute
{
    public class DispoNotMengeBedarfToDisponieren : ClientLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {

                    case "NotMengeBedarfToDisponieren":
                        {
                            if (!Data.ContainsChild("DispoArtikelEK"))
                                return string.Empty;

                            Renlarex.Core.Data.DataContainerSet ekDatenContainerSet = Data.GetChild("DispoArtikelEK") as Renlarex.Core.Data.DataContainerSet;

                            foreach (Renlarex.Core.Data.DataContainer artikelDC in ekDatenContainerSet)
                            {
                                // The guard checks Disponieren and NotMenge only.
                                if (artikelDC.ContainsField("Disponieren") && artikelDC.ContainsField("NotMenge"))
                                {
                                    artikelDC["Disponieren"] = artikelDC["NotMenge"];
                                    // For example, 7 / 2 = 3.5. A zero factor throws, and rows
                                    // processed before it keep their new values.
                                    artikelDC["DisponierenEKME"] = System.Math.Round(Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["NotMenge"]) / Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["UmrechnungsfaktorEK"]), 4);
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
