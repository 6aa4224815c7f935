/*
 * For the function name "DispoRAVBeginnFixterminBedarfBZRAVToDisponierenRahmen", updates each row
 * of the DispoArtikelRAV child set. It sets DisponierenRahmen from
 * RahmenvertragBeginnFixterminBedarfBZRAV, then derives DisponierenRahmenEKME from it by dividing
 * by UmrechnungsfaktorEK and rounding to four places. It also sets the begin and first plan dates
 * from RahmenvertragBeginnFixtermin and the end date from RahmenvertragBeginnFixterminEndeBZRAV.
 * Each assignment is guarded on its own, so a row missing some fields still gets the others.
 */
using Renlarex.OfficeLine.Shared.ClientActions;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.ClientLibraryExecute
{
    public class DispoRAVBeginnFixterminBedarfBZRAVToDisponierenRahmen : ClientLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {

                    case "DispoRAVBeginnFixterminBedarfBZRAVToDisponierenRahmen":
                        {
                            if (!Data.ContainsChild("DispoArtikelRAV"))
                                return string.Empty;

                            Renlarex.Core.Data.DataContainerSet ravDatenContainerSet = Data.GetChild("DispoArtikelRAV") as Renlarex.Core.Data.DataContainerSet;

                            foreach (Renlarex.Core.Data.DataContainer artikelDC in ravDatenContainerSet)
                            {
                                // This step must come before the EKME step, so the conversion uses
                                // the newly copied quantity.
                                if (artikelDC.ContainsField("DisponierenRahmen") && artikelDC.ContainsField("RahmenvertragBeginnFixterminBedarfBZRAV"))
                                    artikelDC["DisponierenRahmen"] = artikelDC["RahmenvertragBeginnFixterminBedarfBZRAV"];
                                // If the source field was missing, the conversion uses whatever
                                // DisponierenRahmen already held. For example, 100 / 8 = 12.5. A
                                // zero factor throws, and the catch returns the message.
                                if (artikelDC.ContainsField("DisponierenRahmenEKME") && artikelDC.ContainsField("DisponierenRahmen"))
                                    artikelDC["DisponierenRahmenEKME"] = System.Math.Round(Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["DisponierenRahmen"]) / Renlarex.Core.Tools.ConversionHelper.ToDecimal(artikelDC["UmrechnungsfaktorEK"]), 4);
                                // RavBeginnDatum and RAVErsterPlantermin both take
                                // RahmenvertragBeginnFixtermin, so after this run they are equal.
                                if (artikelDC.ContainsField("RavBeginnDatum") && artikelDC.ContainsField("RahmenvertragBeginnFixtermin"))
                                    artikelDC["RavBeginnDatum"] = artikelDC["RahmenvertragBeginnFixtermin"];
                                // The end date comes from the BZRAV end field, not from the one
                                // used for the begin date.
                                if (artikelDC.ContainsField("RavEndeDatum") && artikelDC.ContainsField("RahmenvertragBeginnFixterminEndeBZRAV"))
                                    artikelDC["RavEndeDatum"] = artikelDC["RahmenvertragBeginnFixterminEndeBZRAV"];
                                if (artikelDC.ContainsField("RAVErsterPlantermin") && artikelDC.ContainsField("RahmenvertragBeginnFixtermin"))
                                    artikelDC["RAVErsterPlantermin"] = artikelDC["RahmenvertragBeginnFixtermin"];
                            }
                        }
                        break;
                }
                return string.Empty;
            }
            catch (System.Exception ex)
            {
                // The message goes back to the caller, and rows already processed keep their
                // changes.
                return ex.Message;
            }
        }
    }
}
