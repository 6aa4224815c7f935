/*
 * Runs a supplier rating under an exclusive semaphore by handing the chosen aggregate function
 * name to a LiefBewertungManager and executing it with a new key item.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.RENROZO.Chargen.LiefBewertung;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
    public class LieferantenbewertungJob : PrepareExecuteProcessBase
    {
        public const string SemphoreAutoverarbeiten = "Chargenbewertung Lieferanten";

        public string BewertungFunction { get; }

        public LieferantenbewertungJob(Mandant man, string bewertungFunction)
            : base(man)
        {
            BewertungFunction = bewertungFunction;
            // Null, empty or whitespace input falls back to "AVG", so the property is never blank.
            if (string.IsNullOrWhiteSpace(BewertungFunction)) BewertungFunction = "AVG";
        }

        public override void Execute()
        {
            using (Semaphore semaphore = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Exclusive))
            {
                LiefBewertungManager liefBewertungManager = new LiefBewertungManager(Mandant, BewertungFunction);
                // A fresh LiefBewertungKeyItem with no values set is passed as the key.
                liefBewertungManager.Execute(new LiefBewertungKeyItem());
            }
        }

        public override void Prepare()
        {
        }
    }
}
