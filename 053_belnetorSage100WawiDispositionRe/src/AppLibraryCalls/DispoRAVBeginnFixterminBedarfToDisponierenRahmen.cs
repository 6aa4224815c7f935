/*
 * For the function name RAVBeginnFixterminBedarfToDisponierenRahmen, fills up to four fields on
 * each DispoArtikelRAV row. DisponierenRahmen is taken from RahmenvertragBeginnFixterminBedarf,
 * and RavBeginnDatum and RAVErsterPlantermin from ReichweiteRavMengeOffenDatum. RavEndeDatum comes
 * from RahmenvertragBeginnFixtermin. Values are assigned unchanged. A missing set or another name
 * returns an empty string; an exception returns its message.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls
{
    public class DispoRAVBeginnFixterminBedarfToDisponierenRahmen : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    case "RAVBeginnFixterminBedarfToDisponierenRahmen":
                        if (Data.ContainsChild("DispoArtikelRAV") == false) return string.Empty;
                        // Data.GetChild Extensions
                        DataContainerSet Dispo = Data.GetChild("DispoArtikelRAV") as DataContainerSet;

                        foreach (DataContainer dc in Dispo)
                        {
                            // Each copy is guarded separately, so one absent column skips only
                            // that assignment.
                            if (dc.ContainsField("DisponierenRahmen") && dc.ContainsField("RahmenvertragBeginnFixterminBedarf")) 
                                dc["DisponierenRahmen"] = dc["RahmenvertragBeginnFixterminBedarf"];
                            // Start date and first plan date share ReichweiteRavMengeOffenDatum.
                            // The BZRAV variant takes all its sources from different fields.
                            if (dc.ContainsField("RavBeginnDatum") && dc.ContainsField("ReichweiteRavMengeOffenDatum")) 
                                dc["RavBeginnDatum"] = dc["ReichweiteRavMengeOffenDatum"];
                            if (dc.ContainsField("RavEndeDatum") && dc.ContainsField("RahmenvertragBeginnFixtermin")) 
                                dc["RavEndeDatum"] = dc["RahmenvertragBeginnFixtermin"];
                            if (dc.ContainsField("RAVErsterPlantermin") && dc.ContainsField("ReichweiteRavMengeOffenDatum")) 
                                dc["RAVErsterPlantermin"] = dc["ReichweiteRavMengeOffenDatum"];                                                    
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
