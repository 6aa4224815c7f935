/*
 * For the function name "DispoRAVBeginnFixterminBedarfToDisponierenRahmen", updates each row of
 * the DispoArtikelRAV child set. It sets DisponierenRahmen from RahmenvertragBeginnFixterminBedarf
 * and computes DisponierenRahmenEKME as that value divided by UmrechnungsfaktorEK, rounded to four
 * places. It also sets the begin and first plan dates from RahmenvertragBeginnFixterminBeginn and
 * the end date from RahmenvertragBeginnFixterminEnde. Each field pair is checked separately.
 */
using Renlarex.OfficeLine.Shared.ClientActions;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.ClientLibraryExecute
{
    public class DispoRAVBeginnFixterminBedarfToDisponierenRahmen : ClientLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {

                    case "DispoRAVBeginnFixterminBedarfToDisponierenRahmen":
                        {
                            if (!Data.ContainsChild("DispoArtikelRAV"))
                                return string.Empty;

                            Renlarex.Core.Data.DataContainerSet ravDatenContainerSet = Data.GetChild("DispoArtikelRAV") as Renlarex.Core.Data.DataContainerSet;

                            foreach (Renlarex.Core.Data.DataContainer artikelDC in ravDatenContainerSet)
                            {
                                // Runs first, so the EKME step below converts the new quantity
                                // rather than the old one.
                                if (artikelDC.ContainsField("DisponierenRahmen") && artikelDC.ContainsField("RahmenvertragBeginnFixterminBedarf"))
                                    artikelDC["DisponierenRahmen"] = artikelDC["RahmenvertragBeginnFixterminBedarf"];
                                // If the row lacks RahmenvertragBeginnFixterminBedarf, the
                                // existing DisponierenRahmen is converted instead. For example, 60
                                // / 4 = 15. A zero factor throws, and its message is returned.
                                if (artikelDC.ContainsField("DisponierenRahmenEKME") && artikelDC.ContainsField("DisponierenRahmen"))
                                    artikelDC["DisponierenRahmenEKME"] = System.Math.Round(Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["DisponierenRahmen"]) / Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["UmrechnungsfaktorEK"]), 4);
                                // RavBeginnDatum and RAVErsterPlantermin share one source field,
                                // so both end up with the same date.
                                if (artikelDC.ContainsField("RavBeginnDatum") && artikelDC.ContainsField("RahmenvertragBeginnFixterminBeginn"))
                                    artikelDC["RavBeginnDatum"] = artikelDC["RahmenvertragBeginnFixterminBeginn"];
                                if (artikelDC.ContainsField("RavEndeDatum") && artikelDC.ContainsField("RahmenvertragBeginnFixterminEnde"))
                                    artikelDC["RavEndeDatum"] = artikelDC["RahmenvertragBeginnFixterminEnde"];
                                if (artikelDC.ContainsField("RAVErsterPlantermin") && artikelDC.ContainsField("RahmenvertragBeginnFixterminBeginn"))
                                    artikelDC["RAVErsterPlantermin"] = artikelDC["RahmenvertragBeginnFixterminBeginn"];
                            }
                        }
                        break;
                }
                return string.Empty;
            }
            catch (System.Exception ex)
            {
                // Rows updated before the exception stay changed.
                return ex.Message;
            }
        }
    }
}
