/*
 * Holds a ZusatzkostenRueckstellungsBuchungenItem, its ZusatzkostenRueckstellungenItem and the
 * ZusatzkostenItem together, so the three can be passed around as one object. The constructor
 * checks all three for null and stores them, and the read-only properties hand back the same
 * references. Dispose only drops these references, after which every property returns null.
 */
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Haltet die Daten für die Rückstellungsbuchungen.
    /// </summary>
    public class RueckstellungsBuchungContainer : IDisposable
    {
        /// <summary>
        /// The three references are set only in the constructor and cleared only in Dispose;
        /// nothing else in the class writes them.
        /// </summary>
        private ZusatzkostenItem _zkItem;
        private ZusatzkostenRueckstellungsBuchungenItem _zkRueckstellungsBuchung;
        private ZusatzkostenRueckstellungenItem _zkRueckstellungsOp;

        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="zkRueckstellungsBuchung">Zusatzkosten-Rückstellungsbuchung.</param>
        /// <param name="zkRueckstellungsOp">Zusatzkosten-Rückstellungs-Offene-Posten.</param>
        /// <param name="zkItem">Zusatzkostenposition.</param>
        public RueckstellungsBuchungContainer(ZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchung, ZusatzkostenRueckstellungenItem zkRueckstellungsOp, ZusatzkostenItem zkItem)
        {
            // Each argument is checked before it is stored, so no property can return null until
            // Dispose runs. The exception names the parameter that was null.
            _zkRueckstellungsBuchung = zkRueckstellungsBuchung ?? throw new ArgumentNullException("zkRueckstellungsBuchung");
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
        /// Zusatzkosten-Rückstellungsbuchung.
        /// </summary>
        public ZusatzkostenRueckstellungsBuchungenItem ZkRueckstellungsBuchung
        {
            get { return _zkRueckstellungsBuchung; }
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
            // This flag turns every Dispose call after the first into a no-op.
            if (!_disposedValue)
            {
                // Within this class only Dispose() calls this method, and it always passes true.
                // There is no finalizer, so the false case is reached only from a derived class.
                if (disposing)
                {
                    // Managed Ressources
                    _zkRueckstellungsBuchung = null;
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
            // Only the references are cleared. The entity objects themselves are not disposed and
            // stay usable by any other holder.
            Dispose(true);
        }

        #endregion

        #endregion
    }
}
