/*
 * For the function name DispoRAVBeginnFixterminBedarfBZRAVToDisponierenRahmen, overwrites up to
 * four fields on each DispoArtikelRAV row. DisponierenRahmen is taken from
 * RahmenvertragBeginnFixterminBedarfBZRAV, and RavBeginnDatum and RAVErsterPlantermin both from
 * RahmenvertragBeginnFixterminBeginn. RavEndeDatum comes from
 * RahmenvertragBeginnFixterminEndeBZRAV. Values are assigned as they are, with no conversion or
 * rounding. Other names or a missing set return an empty string, and an exception returns its
 * message.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls
{
    public class DispoRAVBeginnFixterminBedarfBZRAVToDisponierenRahmen : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    // Unlike the EK calls, this case label keeps the Dispo prefix, so the caller
                    // must pass the full name.
                    case "DispoRAVBeginnFixterminBedarfBZRAVToDisponierenRahmen":
                        if (Data.ContainsChild("DispoArtikelRAV") == false) return string.Empty;
                        // Data.GetChild Extensions
                        DataContainerSet Dispo = Data.GetChild("DispoArtikelRAV") as DataContainerSet;

                        foreach (DataContainer dc in Dispo)
                        {
                            // Each copy checks its own pair of fields, so a row missing one column
                            // still gets the other copies.
                            if (dc.ContainsField("DisponierenRahmen") && dc.ContainsField("RahmenvertragBeginnFixterminBedarfBZRAV")) 
                                dc["DisponierenRahmen"] = dc["RahmenvertragBeginnFixterminBedarfBZRAV"];
                            if (dc.ContainsField("RavBeginnDatum") && dc.ContainsField("RahmenvertragBeginnFixterminBeginn")) 
                                dc["RavBeginnDatum"] = dc["RahmenvertragBeginnFixterminBeginn"];
                            if (dc.ContainsField("RavEndeDatum") && dc.ContainsField("RahmenvertragBeginnFixterminEndeBZRAV")) 
                                dc["RavEndeDatum"] = dc["RahmenvertragBeginnFixterminEndeBZRAV"];
                            if (dc.ContainsField("RAVErsterPlantermin") && dc.ContainsField("RahmenvertragBeginnFixterminBeginn")) 
                                dc["RAVErsterPlantermin"] = dc["RahmenvertragBeginnFixterminBeginn"];                                                                                        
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
