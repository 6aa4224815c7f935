/*
 * For the function name "CNYBedarfToDisponieren", copies BedarfCnyPeriode into Disponieren for
 * each row of the DispoArtikelEK child set. It also stores the quantity divided by
 * UmrechnungsfaktorEK, rounded to four places, in DisponierenEKME. Errors are returned as message
 * text rather than thrown.
 */
using Renlarex.OfficeLine.Shared.ClientActions;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.ClientLibraryExecute
{
    public class DispoCNYBedarfToDisponieren : ClientLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {

                    case "CNYBedarfToDisponieren":
                        {
                            if (!Data.ContainsChild("DispoArtikelEK"))
                                return string.Empty;

                            Renlarex.Core.Data.DataContainerSet ekDatenContainerSet = Data.GetChild("DispoArtikelEK") as Renlarex.Core.Data.DataContainerSet;

                            foreach (Renlarex.Core.Data.DataContainer artikelDC in ekDatenContainerSet)
                            {
                                // Only rows that have both Disponieren and BedarfCnyPeriode are
                                // changed.
                                if (artikelDC.ContainsField("Disponieren") && artikelDC.ContainsField("BedarfCnyPeriode"))
                                {
                                    artikelDC["Disponieren"] = artikelDC["BedarfCnyPeriode"];
                                    // For example, 10 / 3 gives 3.3333. A zero factor throws, and
                                    // the catch returns the message after earlier rows were
                                    // updated.
                                    artikelDC["DisponierenEKME"] = System.Math.Round(Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["BedarfCnyPeriode"]) / Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["UmrechnungsfaktorEK"]), 4);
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
