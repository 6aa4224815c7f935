/*
 * Base for dispo build engines, which must be called in the order Init, Prepare, Execute. Init
 * stores the client context and loads the user's dispo items, and the subclass's Prepare builds
 * documents and sets DispoItemsInProcess. Execute runs Executing in one transaction, inserts the
 * collected results, saves each item in process and commits. Failures are collected in Errors
 * instead of being thrown, and SetRefItem and GetRefItem link document positions to their dispo
 * items through a parameter bag.
 */
using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Data;
using belnetor.Disposition;


namespace belnetor.Sage100.Wawi.Disposition
{
	public abstract class BuildEngine
	{
		/// <summary>
		/// Set only in Init; the subclass reads these for every database and document call.
		/// </summary>
		protected Renlarex.OfficeLine.Engine.Mandant Man { get; private set; }
		protected int ConnId { get; private set; }
		protected short AppYear { get; private set; }
		protected DateTime AppDate { get; private set; }

		protected IEnumerable<DisArtikelStatistikBenutzer> DispoItems { get; private set; }
		/// <summary>
		/// A subclass must assign this in Prepare, because Execute enumerates it to save items.
		/// </summary>
		protected IEnumerable<DisArtikelStatistikBenutzer> DispoItemsInProcess { get; set; }

		public List<DisponierenResultItem> DisponierenResults = new List<DisponierenResultItem>();
		public Renlarex.OfficeLine.Shared.ApplicationStateInfo Errors { get; } = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();

		public virtual void Init(Renlarex.OfficeLine.Engine.Mandant man, int connId, DateTime appDate, short appYear)
		{
			Man = man;
			ConnId = connId;
			AppYear = appYear;
			AppDate = appDate;

			// Loads the items for this connection id, client and current user name.
			DispoItems = DisArtikelStatistikBenutzerData.GetDisponieren(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), connId, Man.Id, Man.Benutzer.Name);
		}

		public DisArtikelStatistikBenutzer GetRefItem(Renlarex.OfficeLine.Shared.ParameterBag bag)
		{
			// Returns null when the bag has no link, for example on free-text positions.
			if (!bag.ExistParameter("belnetorDispoItem"))
				return null;

			// The 'as' cast gives null if the stored object is of another type.
			return bag.ObjectValues["belnetorDispoItem"] as DisArtikelStatistikBenutzer;
		}

		public void SetRefItem(Renlarex.OfficeLine.Shared.ParameterBag bag, DisArtikelStatistikBenutzer item)
		{
			bag.ObjectValues["belnetorDispoItem"] = item;
		}

		public abstract void Prepare(Renlarex.OfficeLine.Shared.ParameterBag bag);

		protected abstract void Executing();

		public virtual void Execute(int sessionId = 0)
		{
			// The flag stays true until the commit succeeds, so any earlier failure leads to the
			// rollback in finally.
			bool transactionRollback = true;
			try
			{
				Man.MainDevice.GenericConnection.BeginTransaction();
				transactionRollback = true;

				Executing();

				// Results and item updates are written in the same transaction as the documents,
				// after Executing.
				DisponierenResultData.Insert(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), Man.Id, DisponierenResults, sessionId);

				foreach (DisArtikelStatistikBenutzer item in DispoItemsInProcess)
					DisArtikelStatistikBenutzerData.Save(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), item);

				Man.MainDevice.GenericConnection.CommitTransaction();
				transactionRollback = false;
			}
			catch (Exception ex)
			{
				// The exception is swallowed and its message is appended with code 25020, so
				// callers must check Errors to learn that Execute failed.
				Errors.AppendError(25020, ex.Message);
			}
			finally
			{
				if (transactionRollback)
					Man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}
	}
}
