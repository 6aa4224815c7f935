/*
 * Pairs a ZusatzkostenRueckstellungenItem with its ZusatzkostenItem so both travel as one object.
 * The constructor rejects null for either argument, and the properties return the stored
 * references unchanged. Dispose clears the references, after which both properties return null.
 */
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Haltet die Daten für die Rückstellungen.
    /// </summary>
    public class RueckstellungsOpContainer : IDisposable
    {
        private ZusatzkostenItem _zkItem;
        private ZusatzkostenRueckstellungenItem _zkRueckstellungsOp;

        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="zkRueckstellungsOp">Zusatzkosten-Rückstellungs-Offene-Posten.</param>
        /// <param name="zkItem">Zusatzkostenposition.</param>
        public RueckstellungsOpContainer(ZusatzkostenRueckstellungenItem zkRueckstellungsOp, ZusatzkostenItem zkItem)
        {
            // Both checks run before anything else is stored. A container that was built
            // successfully therefore holds two non-null references until it is disposed.
            _zkRueckstellungsOp = zkRueckstellungsOp ?? throw new ArgumentNullException("zkRueckstellungsOp");
            _zkItem = zkItem ?? throw new ArgumentNullException("zkItem");
        }
        #endregion

        #region Properties

        /// <summary>
        /// Zusatzkostenposition.
        /// </summary>
        public ZusatzkostenItem ZkItem
        {
            get { return _zkItem; }
        }

        /// <summary>
        /// Zusatzkosten-Rückstellungs-Offene-Posten.
        /// </summary>
        public ZusatzkostenRueckstellungenItem ZkRueckstellungsOp
        {
            get { return _zkRueckstellungsOp; }
        }

        #endregion

        #region Destructors

        #region IDisposable Support

        /// <summary>
        /// Löst Speicher, verwaltete und nicht verwaltete Ressourcen
        /// </summary>
        /// <param name="disposing">Dispose falls true.</param>
        protected virtual void Dispose(bool disposing)
        {
            // Because of this flag, every Dispose call after the first does nothing.
            if (!_disposedValue)
            {
                // In this class Dispose() is the only caller and always passes true; no finalizer
                // exists.
                if (disposing)
                {
                    // Managed Ressources
                    _zkRueckstellungsOp = null;
                    _zkItem = null;
                }

                _disposedValue = true;
            }
        }

        private bool _disposedValue;

        /// <summary>
        /// Löst alle Ressourcen
        /// </summary>
        public void Dispose()
        {
            // Only the references are dropped. The entity objects are not disposed and remain
            // usable by anyone else who holds them.
            Dispose(true);
        }

        #endregion

        #endregion
    }
}
