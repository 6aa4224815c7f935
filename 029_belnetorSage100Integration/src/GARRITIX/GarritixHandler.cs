/*
 * Handles Garritix callbacks. After a Mandant is opened, it sets up Dapper and saves the current
 * client name for the logged-in Benutzer; every other list id is ignored. Entry returns true in
 * every case.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace belnetor.Sage100.Integration.GARRITIX
{
    public class GarritixHandler : IGarritixCallback
    {
        public bool Entry(IGarritixContext context)
        {
            switch (context.ListId)
            {
                case GarritixDefinitionManager.GarritixListId.vl_AfterOpenMandant:
                    // This runs outside the try, so its exceptions are not swallowed here.
                    belnetor.Shared.Data.Bootstrap.BoostrapDapper();
                    // Errors from the cast or the save are swallowed, and the callback still
                    // returns true.
                    try
                    {
                        var man = (GARRITIXContextAfterOpenMandant)context;

                        // Benutzername speichern
                        man.Mandant.Benutzer.SaveClientName(man.Mandant);
                    }
                    catch (System.Exception)
                    {
                    }
                    return true;
                default:
                    return true;
            }
        }
    }
}
