using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using Entis = belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Container zum Speichern von Beleg + Zusatzkosten + Transaktion
    /// </summary>
    public class BuchungContainer : IDisposable
    {
        /// <summary>
        /// The constructor rejects null for the document, the transaction and the item, so every
        /// property can dereference these fields until Dispose clears them.
        /// </summary>
        private Renlarex.OfficeLine.Wawi.BelegEngine.Beleg _beleg;
        private Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion _trans;
        private ZusatzkostenItem _zkItem;
        /// <summary>
        /// Zero until UpdateTransaction runs or the setter is used; it only holds the value
        /// returned by the last Update call.
        /// </summary>
        private int _tan;

        #region Konstruktor(en)

        /// <summary>
        /// Initialisiert eine Instanz der <see cref="BuchungContainer"/>-Klasse.
        /// </summary>
        /// <param name="beleg">Der Beleg.</param>
        /// <param name="trans">Die Transaktion.</param>
        /// <param name="zkItem">Der Zusatzkostenitem.</param>
        /// <exception cref="System.ArgumentNullException">
        /// beleg - Der Wert darf nicht null sein.
        /// or
        /// trans - Der Wert darf nicht null sein.
        /// or
        /// zkItem - Der Wert darf nicht null sein.
        /// </exception>
        public BuchungContainer(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg, Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion trans, Entis.ZusatzkostenItem zkItem)
        {
            this._beleg = beleg ?? throw new ArgumentNullException(nameof(beleg));
            this._trans = trans ?? throw new ArgumentNullException(nameof(trans));
            this._zkItem = zkItem ?? throw new ArgumentNullException(nameof(zkItem));
        }

        #endregion Konstruktor(en)

        #region Properties

        /// <summary>
        /// Gibt die Transaktion zurück.
        /// </summary>
        /// <returns>Die Transaktion</returns>
        public Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion Transaction
        {
            get { return this._trans; }
        }
        /// <summary>
        /// Gibt den Beleg zurück.
        /// </summary>
        /// <returns>Der Beleg.</returns>
        public Renlarex.OfficeLine.Wawi.BelegEngine.Beleg Beleg
        {
            get { return this._beleg; }
        }
        /// <summary>
        /// Gibt den Status, ob die Zusatzkosten storniert wurden, zurück oder setzt diesen.
        /// </summary>
        /// <value>
        /// <c>true</c> storniert; <c>false</c> nicht storniert.
        /// </value>
        public bool Storniert { get; set; }
        /// <summary>
        /// Gibt die TAN (= von DB zurückgegebener Wert von 'SpTransaktion_Update') zurück oder setzt diese.
        /// </summary>
        /// <returns>Die TAN.</returns>
        public int Tan
        {
            get { return this._tan; }
            set { this._tan = value; }
        }
        /// <summary>
        /// Gibt die Sollkontonummer zurück.
        /// </summary>
        /// <returns>Die Sollkontonummer.</returns>
        public string KontoSoll
        {
            // Goes straight through the transaction's booking, so it throws once Dispose has set
            // the transaction to null.
            get { return this._trans.Buchung.KontoSoll.Kontonummer; }
        }
        /// <summary>
        /// Gibt die Habenkontonummer zurück.
        /// </summary>
        /// <returns>Die Habenkontonummer.</returns>
        public string KontoHaben
        {
            get { return this._trans.Buchung.KontoHaben.Kontonummer; }
        }
        /// <summary>
        /// Gibt den Zusatzkostenitem zurück.
        /// </summary>
        /// <returns>Der Zusatzkostenitem.</returns>
        public Entis.ZusatzkostenItem ZkItem
        {
            get { return this._zkItem; }
        }

        #endregion Properties

        #region Methoden

        /// <summary>
        /// Updated Transaktion in WAWI.
        /// </summary>
        /// <returns></returns>
        public int UpdateTransaction()
        {
            // The value returned by Update is stored as the TAN as well as returned, so the Tan
            // property always matches the last successful update.
            int tan = this._trans.Update(true);
            this._tan = tan;
            return tan;
        }

        #endregion Methoden

        #region IDisposable Support

        /// <summary>
        /// Guards Dispose so that a second call does nothing.
        /// </summary>
        bool _disposedValue = false; // Dient zur Erkennung redundanter Aufrufe.

        /// <summary>
        /// Gibt die ressourcen frei.
        /// </summary>
        /// <param name="disposing">Freigabe verwalteter Zustand (verwaltete Objekte).</param>
        protected virtual void Dispose(bool disposing)
        {
           
            if (!this._disposedValue)
            {
                if (disposing)
                {
                    // Only the references are released; the container does not dispose the
                    // document or the transaction, whose owner stays with the caller.
                    this._beleg = null;
                    this._trans = null;
                    this._zkItem = null;
                }

                // The flag is set even when disposing is false, so a later Dispose(true) will not
                // clear the references.
                _disposedValue = true;
            }
        }


        // wird hinzugefügt, um das Muster "entsorgen" richtig zu implementieren.
        /// <summary>
        /// Führt anwendungsdefinierte Aufgaben im Zusammenhang mit dem Freigeben, Zurückgeben oder Zurücksetzen von nicht verwalteten Ressourcen aus.
        /// </summary>
        public void Dispose()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose (bool) weiter oben ein.
            Dispose(true);
        }
        #endregion
    }
}
