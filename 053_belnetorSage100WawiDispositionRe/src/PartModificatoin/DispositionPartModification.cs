/*
 * Sets which detail panels a user sees from stored UI settings. Modification loads the settings
 * for the Mandant, the user's name and the current part context. When any exist, it hides every
 * panel and then applies each matching setting's Sichtbar flag.
 */
using System;
using System.Linq;
using belnetor.Disposition.Benutzer;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.PartModificatoin
{
   public class DispositionPartModification : PartModificationProcessBase
    {
        protected override void Modification(DetailPartReferences detailPartRefs)
        {
            try
            {
               var configs = BenutzerEinstellungenUIData.Get(Mandant.MainDevice.RealConnection(),
                   Mandant.MainDevice.RealTransaction(), Mandant.Id, Mandant.Benutzer.Name, Context.PartContext);

               // Without stored settings, every panel keeps the visibility it arrived with.
               if (!configs.Any()) return;

               // Because everything is hidden first, panels without a matching setting stay
               // hidden, and when two settings name the same panel the later one wins.
               detailPartRefs.ForEach(p=> p.IsVisible = false);

                foreach (BenutzerEinstellungenUIItem config in configs)
                {
                    DetailPartReference dpRef = detailPartRefs.FirstOrDefault(p => p.KeyValue == config.DetailElement);
                    // A setting whose DetailElement matches no panel makes dpRef null, and it is
                    // then skipped.
                    if (dpRef == null) continue;
                    dpRef.IsVisible = config.Sichtbar;
                }

            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw e;
            }
        }
    }
}
