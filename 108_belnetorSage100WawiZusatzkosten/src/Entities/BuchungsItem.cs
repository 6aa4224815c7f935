/*
 * Wraps one posting from the booking engine together with the string key that Buchungen uses to
 * index it. Initialize rejects null, while the Buchung setter accepts it. ToString renders the
 * session handle, debit and credit account numbers, amount, document number, date and text.
 * Dispose only drops the reference to the posting; it does not dispose the posting itself.
 */
using System;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class BuchungsItem : IDisposable
{
    public BuchungsItem() { }

    public BuchungsItem(Buchung buchung) 
    {
        Initialize(buchung);
    }

    private Buchung _buchung;
    private string _collectionKey;


    public string CollectionKey
    {
        get => _collectionKey;

        set => _collectionKey = value;
    }

    public void Initialize(Buchung buchung)
    {
        _buchung = buchung
            ?? throw new ArgumentNullException(nameof(buchung));
    }

    public Buchung Buchung
    {
        get => _buchung;

        set => _buchung = value;
    }

    public override string ToString()
    {
        // With no posting the result is an empty string. A missing debit or credit account prints
        // as '' instead of throwing.
        if (_buchung == null)
            return "";

        var kontoSoll = "";
        if (_buchung.KontoSoll != null)
            kontoSoll = _buchung.KontoSoll.Kontonummer;

        var kontoHaben = "";
        if (_buchung.KontoHaben != null)
            kontoHaben = _buchung.KontoHaben.Kontonummer;

        return string.Format("SitzungsHandle: '{0}'; KontoSoll: '{1}'; KontoHaben: '{2}'; BetragEW: '{3}'",
            _buchung.SitzungsHandle, kontoSoll, kontoHaben, _buchung.BuchungsBetragEW)
            + string.Format("; BelegNummer: '{0}'; BuchungsDatum: '{1}'; BuchungsText: '{2}'",
            _buchung.BelegNummer, _buchung.BuchungsDatum, _buchung.BuchungsText);
    }

    #region IDisposable Members
    private bool _disposedValue = false;

    protected virtual void Dispose(bool disposing)
    {
        if (!_disposedValue)
        {
            if (disposing)
            {
                // free other managed objects that implement
                // IDisposable only
                _buchung = null;

            }
        }
        _disposedValue = true;
    }

    public void Dispose()
    {
        // do not change this code.  put cleanup code in Dispose(bool disposing) above.
        Dispose(true);
        GC.SuppressFinalize(this);
    }
    #endregion
}
