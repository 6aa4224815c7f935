/*
 * Takes a write lock on one document through the inherited semaphore manager, keyed by a purchase
 * or sales lock name and the document id as text; a lock conflict becomes OfficeLineException
 * 25020 naming the locking user.
 */
using belnetor.Sage100.Integration.Telrirel.Properties;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel
{
	internal class AbfSemaManager : SemaphoreManager
	{
		private static string GetName(Erfassungsart erfassungsart)
		{
			// Every value other than Einkauf, not only Verkauf, gets the sales name.
			return erfassungsart == Erfassungsart.Einkauf ? "Beleg (EK)" : "Beleg (VK)";
		}

		public string AquireSemaphore(Mandant man, Erfassungsart erfassungsart, int belId)
		{
			Semaphore sem = null;
			try
			{
				var nameSema = GetName(erfassungsart);
				return base.AquireSemaphore(man, nameSema, belId.ToString(), SemaphoreLockMode.Write);
			}
			catch (SemaphoreException sex)
			{
				// Hinweis: OfficeLineError 25020: Beleg wird momentan von Benutzer {0} bearbeitet.
				throw new OfficeLineException(25020, string.Format(Resources.ErrBelegGespert, sex.LockUser));
			}
			catch (System.Exception)
			{
				if (sem != null) sem.Dispose();

				throw;
			}
		}

	}
}
