/*
 * Loads and caches stock for the current document position in three forms (article stock, batch
 * stock and serial-number stock) and builds the position's user-defined fields. Each stock method
 * fetches from LagerbestandDataProvider with the position's workstation, article, variant and
 * quantity type, then keeps the dictionary in a field so later calls return it. Article and batch
 * stock have reservations subtracted through ReservierungHepler, and serial stock does not. If the
 * article lacks the matching obligation flag or DatabaseState.HasRvb is false, batch and serial
 * stock fall back to _artikelBestand after InitArtikelBestandData.
 */
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using Newtonsoft.Json;
using Plugin.Connectivity;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        private async Task<Dictionary<string, ArtikelBestandItem>> SubstructReservierungArtikelBestandAsync()
        {
            // An empty dictionary counts as not loaded, so an empty result is fetched again on
            // every call.
            if (_artikelBestand != null && _artikelBestand.Any()) return _artikelBestand;
            var provider = new LagerbestandDataProvider(Navigation);
            _artikelBestand = await provider.GetBestand(MdeBuilder.MdeBeleg.Arbeitsplatz, MdeBelegPosition.Artikelnummer, MdeBelegPosition.AuspraegungID, 0, (short?)MdeBelegPosition.MengeArt, false).ConfigureAwait(true);
            // A null result becomes an empty dictionary, so the subtraction step and callers never
            // receive null.
            if (_artikelBestand == null) _artikelBestand = new Dictionary<string, ArtikelBestandItem>();
            var reservierungHepler = new ReservierungHepler(MdeBuilder, MdeBelegPosition);
            reservierungHepler.SubstructReservierung(_artikelBestand);
            return _artikelBestand;
        }

        private async Task<Dictionary<string, ArtikelBestandItem>> SubstructReservierungChargenBestandAsync()
        {
            if (_chargenBestand != null && _chargenBestand.Any()) return _chargenBestand;
            // Batch stock, requested with true as the last GetBestand argument, is fetched only
            // when Chargenpflicht is 1 and HasRvb is set.
            if (MdeBelegPosition.ArtikelItem.Chargenpflicht == 1 && DatabaseState.HasRvb)
            {
                _chargenBestand = await new LagerbestandDataProvider(Navigation).GetBestand(MdeBuilder.MdeBeleg.Arbeitsplatz, MdeBelegPosition.Artikelnummer, MdeBelegPosition.AuspraegungID, 0, (short?)MdeBelegPosition.MengeArt, true).ConfigureAwait(true);
                if (_chargenBestand == null) _chargenBestand = new Dictionary<string, ArtikelBestandItem>();
                var reservierungHepler = new ReservierungHepler(MdeBuilder, MdeBelegPosition);
                reservierungHepler.SubstructReservierung(_chargenBestand);
                return _chargenBestand;
            }
            await InitArtikelBestandData().ConfigureAwait(true);
            // Both fields then reference the same dictionary, so a change through one shows
            // through the other.
            _chargenBestand = _artikelBestand;
            return _chargenBestand;
        }

        private async Task<Dictionary<string, ArtikelBestandItem>> SubstructReservierungSeriennummernBestandAsync()
        {
            if (_serienNrBestand != null && _serienNrBestand.Any()) return _serienNrBestand;
            if (MdeBelegPosition.ArtikelItem.Nachweispflicht == 1 && DatabaseState.HasRvb)
            {
                // Unlike the batch path, no reservations are subtracted from this result.
                _serienNrBestand = await new LagerbestandDataProvider(Navigation).GetBestand(MdeBuilder.MdeBeleg.Arbeitsplatz, MdeBelegPosition.Artikelnummer, MdeBelegPosition.AuspraegungID, 0, (short?)MdeBelegPosition.MengeArt, true).ConfigureAwait(true);
                if (_serienNrBestand == null) _serienNrBestand = new Dictionary<string, ArtikelBestandItem>();
                return _serienNrBestand;
            }
            await InitArtikelBestandData().ConfigureAwait(true);
            _serienNrBestand = _artikelBestand;
            return _serienNrBestand;
        }

        private async Task InitUserFields()
        {

            var hepler = new UserFieldsHelper(Navigation, MdeBuilder, MdeBelegPosition, MdeBelegPosition.UserDefinedFieldsClassName, MdeBelegPosition.UserDefinedFields, UserFieldsPositionStack);
            // The second argument is true when there is no VENummer, which includes the case where
            // _erfassungViewModel is null.
            await hepler.InitUserFields(UserFieldAnzeigeModus.Position, string.IsNullOrWhiteSpace(_erfassungViewModel?.VENummer)).ConfigureAwait(true);
            UserFields2Show = hepler.UserFields2Show;
            // Notifies bindings of NoUserFields after UserFields2Show has been replaced.
            OnPropertyChanged("NoUserFields");
        }
    }


}
