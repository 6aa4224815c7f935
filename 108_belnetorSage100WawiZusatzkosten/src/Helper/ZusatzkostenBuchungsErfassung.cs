/*
 * Holds one additional-cost posting entry: a transaction number, debit and credit accounts, an
 * amount, a date and a memo. Initialize must run first to fill the fields, and only amount, date
 * and memo can be changed afterwards through their setters. Dispose drops the two account
 * references and does nothing else.
 */
using System;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    public class ZusatzkostenBuchungsErfassung : IDisposable
    {
        private Konto _kontoSoll;
        private Konto _kontoHaben;
        private decimal _buchungsbetragEw;
        private DateTime _buchungsdatum;
        private string _buchungsmemo;
        private int _tan;

        /// <summary>
        /// Null accounts throw ArgumentNullException before tan, amount, date or memo are stored;
        /// those four are taken as given without checks, so a null memo stays null.
        /// </summary>
        public void Initialize(int tan, Konto kontoSoll, Konto kontoHaben, decimal buchungsbetragEw, DateTime buchungsdatum, string buchungsmemo)
        {
            _kontoSoll = kontoSoll ?? throw new ArgumentNullException(nameof(kontoSoll));
            _kontoHaben = kontoHaben ?? throw new ArgumentNullException(nameof(kontoHaben));
            _tan = tan;
            _buchungsbetragEw = buchungsbetragEw;
            _buchungsdatum = buchungsdatum;
            _buchungsmemo = buchungsmemo;
        }

        public int Tan
        {
            get => _tan;
        }

        public Konto KontoSoll
        {
            get => _kontoSoll;
        }

        public Konto KontoHaben
        {
            get => _kontoHaben;
        }

        public decimal BuchungsbetragEw
        {
            get => _buchungsbetragEw;
            set => _buchungsbetragEw = value;
        }

        public DateTime Buchungsdatum
        {
            get => _buchungsdatum;
            set => _buchungsdatum = value;
        }

        public string Buchungsmemo
        {
            get => _buchungsmemo;
            set => _buchungsmemo = value;
        }

        #region IDisposable Support
        private bool _disposedValue = false;

        /// <summary>
        /// The flag is set even when disposing is false, so any later call clears nothing further.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposedValue)
            {
                if (disposing)
                {
                    _kontoSoll = null;
                    _kontoHaben = null;
                }
            }

            _disposedValue = true;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
