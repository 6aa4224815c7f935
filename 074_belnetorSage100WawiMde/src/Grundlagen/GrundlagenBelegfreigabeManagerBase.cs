/*
 * Holds the mandant, the application context, an error collection and a list of info messages for
 * approval-settings managers. Derived managers reuse these through the constructor.
 * GetGrundlagenBelegfreigabe clears the errors, builds the settings object through
 * GrundlagenBelegfreigabeHelper, and records any failure before rethrowing it. Dispose drops the
 * mandant and the errors.
 */
using belnetor.Mde.Grundlagen;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Mde.Grundlagen
{
    /// <summary>
    /// ManagerBase für GrundlagenBelegfreigabe
    /// </summary>
    public class GrundlagenBelegfreigabeManagerBase : IDisposable
    {
        /// <summary>
        /// m_mandant and m_errors are not readonly because Dispose sets both of them to null.
        /// </summary>
        private Mandant m_mandant;
        private readonly ApplicationContext m_appContext;
        private ApplicationStateInfo m_errors;
        private readonly IList<string> m_infoMessageList;

        /// <summary>
        /// Initialisiert eine neue Instanz der <see cref="GrundlagenBelegfreigabeManagerBase"/> mit dem
        /// angegebenen Mandanten.
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="appContext">ApplicationContext</param>
        public GrundlagenBelegfreigabeManagerBase(Mandant man, ApplicationContext appContext)
        {
            m_mandant = man ?? throw new ArgumentNullException(nameof(man));
            m_appContext = appContext ?? throw new ArgumentNullException(nameof(appContext));
            m_errors = new ApplicationStateInfo();
            m_infoMessageList = new List<string>();
        }

        /// <summary>
        /// Mandant
        /// </summary>
        public Mandant Mandant
        {
            get { return m_mandant; }
        }

        /// <summary>
        /// GetAppContext
        /// </summary>
        public ApplicationContext AppContext
        {
            get { return m_appContext; }
        }

        /// <summary>
        /// Fehler
        /// </summary>
        public ApplicationStateInfo Errors
        {
            // The collection is created lazily, so Errors still returns a new, empty collection
            // even after Dispose has nulled the field.
            get { return m_errors ?? (m_errors = new ApplicationStateInfo()); }
        }

        /// <summary>
        /// Verarbeitungsinformationen
        /// </summary>
        public IList<string> InfoMessageList
        {
            get { return m_infoMessageList; }
        }

        /// <summary>
        /// GetInfoMessageSummary
        /// </summary>
        public string GetInfoMessageSummary()
        {
            // The summary is built from the same list that callers fill through InfoMessageList.
            return GrundlagenBelegfreigabeHelper.GetInfoMessageSummary(m_infoMessageList);
        }

        /// <summary>
        /// liefert die Grundlagenklasse unabhängig vom Engine-Managergrenzen
        /// </summary>
        /// <param name="mandantId">Integer</param>
        /// <returns>GrundlagenBelegfreigabe</returns>
        public GrundlagenBelegfreigabe GetGrundlagenBelegfreigabe(short mandantId)
        {
            try
            {
                // Errors is cleared at the start of each call, so it only holds errors from the
                // latest call.
                Errors.Clear();

                GrundlagenBelegfreigabe newGrundlagenBelegfreigabe = GrundlagenBelegfreigabeHelper.CreateGrundlagenBelegfreigabe(m_mandant, mandantId);
                return newGrundlagenBelegfreigabe;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The exception is recorded in Errors and also rethrown, so callers can either
                // catch it or inspect Errors afterwards.
                Errors.AppendException(ex);
                throw;
            }
        }

        #region IDisposable

        private bool disposedValue;

        /// <summary>
        /// Dispose
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // disposedValue makes repeated Dispose calls do nothing.
            if (!this.disposedValue)
            {
                if (disposing)
                {
                    // After disposing, Mandant returns null, while AppContext and InfoMessageList
                    // stay available.
                    m_mandant = null;
                    m_errors = null;
                }
                this.disposedValue = true;
            }
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }

        #endregion IDisposable
    }
}
