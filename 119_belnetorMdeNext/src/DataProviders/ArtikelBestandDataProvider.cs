/*
 * Reads article stock at storage places and lets the user turn stock lines into
 * article-and-variant pairs. Every stock read goes to the service only while online. Offline, or
 * on a null answer, it returns an empty MengePosition or an empty sequence instead of null. Both
 * Request… methods fetch the place's stock through GetLagerplatzBestand, let the user choose
 * through a single list or the multiselect page, and convert each chosen line with ToArtikel.
 * ToArtikel loads the full article through ArtikelDataProvider.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    /// <summary>
    /// Article stock at a storage place (ArtikelBestandService); like the other stock providers it
    /// answers online only. The Request… methods let the user pick the article from that stock.
    /// </summary>
    public class ArtikelBestandDataProvider : BaseDataProvider
    {
        private readonly ArtikelBestandService _service;

        public ArtikelBestandDataProvider(INavigation navigation) : base(navigation)
        {
            _service = new ArtikelBestandService(navigation);
        }

        public async Task<MengePosition> GetArtikelLagerplatzBestand(string arbeitsplatz, int platzId, string artikelnummer, int auspraegungId, ArtikelMengenart? mengeart)
        {
            // Offline yields an empty MengePosition, the same as a null server answer, so callers
            // never get null.
            if (!SettingsService.Online) return new MengePosition();
            return await _service.ArtikelLagerplatzBestand(arbeitsplatz, platzId, artikelnummer, auspraegungId, mengeart) ?? new MengePosition();
        }

        public async Task<Tuple<ArtikelItem, ArtikelVariantenItem>> RequestArtikelToLagerplatz(int platzId, ArtikelMengenart mengeart, string title, string lagerplatz, bool manuelCall = false)
        {
            // ToList lets the stock be counted and indexed below without enumerating it again.
            var bestand = (await GetLagerplatzBestand(platzId, mengeart)).ToList();
            if (!bestand.Any()) return null;
            // One line is taken without asking unless manuelCall is set. The list title joins both
            // texts with a space, so "Stock" and "A1" give "Stock A1".
            var pick = bestand.Count == 1 && !manuelCall
                ? bestand[0]
                : await Navigation.NavigateToList<ArtikelBestandItem>($"{title} {lagerplatz}", Application.Current.Resources["ArtikelBestand"] as DataTemplate, bestand);
            // A null pick returns null without loading any article.
            return pick == null ? null : await ToArtikel(pick);
        }

        public async Task<IEnumerable<Tuple<ArtikelItem, ArtikelVariantenItem>>> RequestArtikelToLagerplatzMultiselect(int platzId, ArtikelMengenart mengeart, string title, string lagerplatz)
        {
            var bestand = await GetLagerplatzBestand(platzId, mengeart);
            if (!bestand.Any()) return Enumerable.Empty<Tuple<ArtikelItem, ArtikelVariantenItem>>();
            var vm = new ArtikelMultiSelectViewModel(Navigation) { Title = $"{title} {lagerplatz}" };
            vm.SetArtikelBestand(bestand);
            await Navigation.PushAsync(new ArtikelMultiSelectPage(vm));
            // A result that is not a sequence of ArtikelBestandItem, including null, counts as no
            // picks and gives an empty list.
            var picked = await vm.ClosedTask as IEnumerable<ArtikelBestandItem> ?? Enumerable.Empty<ArtikelBestandItem>();
            var result = new List<Tuple<ArtikelItem, ArtikelVariantenItem>>();
            foreach (var item in picked)
            {
                var art = await ToArtikel(item);
                // Lines whose article cannot be loaded are dropped, so the result can be shorter
                // than the picks.
                if (art != null) result.Add(art);
            }
            return result;
        }

        private async Task<IEnumerable<ArtikelBestandItem>> GetLagerplatzBestand(int platzId, ArtikelMengenart mengeart)
        {
            if (!SettingsService.Online) return Enumerable.Empty<ArtikelBestandItem>();
            return await _service.LagerplatzBestand(platzId, mengeart) ?? Enumerable.Empty<ArtikelBestandItem>();
        }

        private async Task<Tuple<ArtikelItem, ArtikelVariantenItem>> ToArtikel(ArtikelBestandItem item)
        {
            // Each picked line costs a separate article lookup.
            var art = await new ArtikelDataProvider(Navigation).Get(item.Artikelnummer);
            if (art == null) return null;
            // The variant is matched by AuspraegungID. When none matches, Item2 is null while
            // Item1 still holds the article.
            return Tuple.Create(art, art.Varianten.FirstOrDefault(v => v.AuspraegungID == item.AuspraegungId));
        }
    }
}
