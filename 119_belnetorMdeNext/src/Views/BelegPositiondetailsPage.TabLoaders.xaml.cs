using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using MvvmHelpers.Commands;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Forms.Internals;

using belnetor.Extensions.Data;

using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;

using belnetor.Mde.Next.DataProviders;


using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        private async Task InitPalettenbestand(bool initBestandVater)
        {
            try
            {
                // && binds tighter than ||, so this reads as (Vater tab and no Vater cache) or
                // (own tab and no own cache). Each tab loads only its own data.
                if (initBestandVater && _palettenBestandVater == null || !initBestandVater && _palettenBestand == null)
                    await InitPalettenBestandData(initBestandVater);

                string hauptlagerplatz = string.Empty;
                string pickplatz = string.Empty;
                // No storage location is looked up for a null or zero PlatzID, and the field stays
                // empty.
                if (this.MdeBelegPosition.ArtikelItem.PlatzID.GetValueOrDefault(0) > 0)
                {
                    LagerplaetzeItem lp = await new LagerplatzDataProvider(this.Navigation).SearchAsync(0, 0, MdeBelegPosition.ArtikelItem.PlatzID.ToString(), false);
                    hauptlagerplatz = lp?.Kurzbezeichnung;
                }

                // The pick location comes from a user-defined field that may not exist for this
                // article. It is looked up only when the field holds an ID greater than zero.
                if (MdeBelegPosition.ArtikelItem.UserDefinedFields.Contains("USER_PickPlatzID"))
                {
                    int? pickLp = MdeBelegPosition.ArtikelItem.UserDefinedFields["USER_PickPlatzID"].GetValue<int>();
                    if (pickLp.GetValueOrDefault(0) > 0)
                    {
                        LagerplaetzeItem lp = await new LagerplatzDataProvider(this.Navigation).SearchAsync(0, 0, pickLp.ToString(), false);
                        pickplatz = lp?.Kurzbezeichnung;
                    }
                }

                var viewModel = initBestandVater ? _palettenbestandVaterViewModel : _palettenbestandViewModel;
                viewModel = new PositionInfoPalettenbestandViewModel(this.Navigation, MdeBelegPosition)
                {
                    Hauptlagerplatz = hauptlagerplatz,
                    Pickplatz = pickplatz,
                };

                // Each selected pallet becomes one manual position with one reference that holds
                // one pallet (year and shipping unit). The whole set is saved as a single document
                // of type "NAC".
                viewModel.SubmitPalettenPrintCommand = new AsyncCommand(async () =>
                {
                    // Where is lazy, so the selection is read again at Any and again in the
                    // foreach. Both see the same state because nothing awaits in between.
                    var items = viewModel.PosInfoPalettenbestandList.Where(a => a.Selected);
                    if (!items.Any()) return;

                    MdeBelegartenItem belegart = MdeBelegartenData
                                                    .Get(_settingsService.LocalConnection, null, new Dictionary<string, object>
                                                    {
                                                        { "Kennzeichen", "NAC" },
                                                        { "Mandant", _settingsService.SelectedConnection.ManId}
                                                    })
                                                    .FirstOrDefault();
                    // Without a configured "NAC" document type for the current client, nothing is
                    // built or saved.
                    if (belegart == null || string.IsNullOrWhiteSpace(belegart.Kennzeichen))
                    {
                        await new MdeBaseViewModel().ShowErrorSnackbarAsync(AppResources.ErrPrintNVE, string.Format(AppResources.ErrorMdeBelegartNotFound, "NAC"));
                        return;
                    }

                    var builder = MdeBuilderFactory.GetMdeBuilder(this.Navigation, belegart);
                    builder.InitBelegTest();

                    foreach (PalettenBestandItem item in items.Select(a => a.PalettenBestandItem))
                    {
                        var pos = new MdeBelegPosition { PosType = MdePositionsType.Palette };
                        pos.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(_settingsService.LocalConnection, null, pos.UserDefinedFieldsClassName);
                        builder.AddPosition(pos);

                        var posRef = new MdeBelegPositionReferenz();
                        pos.Referenzen.Add(posRef);

                        posRef.Paletten.Add(new MdeBelegPositionReferenzPal { Belegjahr = item.BelegJahr, Versandeinheit = item.Versandeinheit });
                    }

                    // Keys are set only after all positions have been added, so every position and
                    // reference is included before saving.
                    builder.MdeBeleg.UpdateKeys();

                    try
                    {
                        // speichern des Belegs 
                        var mdeBelegService = new MdeBelegService(this.Navigation);
                        // The page closes only after the save returns. If the save throws, the
                        // error is shown and the user stays on the page with the selection intact.
                        await mdeBelegService.SaveBeleg(builder.MdeBeleg, SollBelegUpdateMode.None, SollBelegSperrMode.None);
                        await this.Navigation.PopAsync();

                        new MdeBaseViewModel().ShowInfo(AppResources.CaptionBelegSaved);
                    }
                    catch (Exception ex)
                    {
                        new MdeBaseViewModel().ShowError(ex.Message);
                    }
                });

                if (initBestandVater)
                {
                    this._palettenbestandVaterViewModel = viewModel;
                    // A new view model is built on every visit to the tab, so the list is refilled
                    // from the cache each time and earlier selections are not kept.
                    if (_palettenBestandVater.Any()) _palettenBestandVater.Values.ForEach(a => this._palettenbestandVaterViewModel.PosInfoPalettenbestandList.Add(new PositionInfoPalettenbestandItemViewModel(base.Navigation, a)));

                    this.PositionArtikelInfoPalettenbestandVater.BindingContext = _palettenbestandVaterViewModel;
                    this.ListPalettenbestandVater.ItemsSource = _palettenbestandVaterViewModel.PosInfoPalettenbestandList;
                }
                else
                {
                    this._palettenbestandViewModel = viewModel;
                    if (_palettenBestand.Any()) _palettenBestand.Values.ForEach(a => this._palettenbestandViewModel.PosInfoPalettenbestandList.Add(new PositionInfoPalettenbestandItemViewModel(base.Navigation, a)));

                    this.PositionArtikelInfoPalettenbestand.BindingContext = _palettenbestandViewModel;
                    this.ListPalettenbestand.ItemsSource = _palettenbestandViewModel.PosInfoPalettenbestandList;
                }
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel().ShowError(ex.Message);
            }
            finally { }
        }

        private void InitChargenMdeBelegPosition()
        {
            var vm = new PositionInfoChargenErfasstViewModel(this.Navigation, this.MdeBelegPosition);
            this.ListChargenErfasst.ItemsSource = vm.ToArtikelInfoChargenErfasst();
            this.PositionArtikelInfoChargenErfasst.BindingContext = vm;
        }

        private void InitSeriennummernMdeBelegPosition()
        {
            var vm = new PositionInfoSeriennummernErfasstViewModel(this.Navigation, this.MdeBelegPosition);
            this.ListSeriennummernErfasst.ItemsSource = vm.ToArtikelInfoSeriennumernErfasst();
            this.PositionArtikelInfoSeriennummernErfasst.BindingContext = vm;
        }

        private async Task InitPictures()
        {
            if (_pictures == null)
                await InitArtikelPictures();

            // Children are cleared but rows are not. Rows already added on a previous visit are
            // reused, because the check below adds only the missing ones.
            this.GridPictures.Children.Clear();
            var vm = new PositionInfoPictureViewModel(this.Navigation, this.MdeBelegPosition);
            vm.PosInfoPictures.AddRange(this._pictures);
            foreach (var pic in vm.PosInfoPictures)
            {
                // The index comes from the child count before this picture is added. For example,
                // the third picture gets index 2, so pictures fill the grid in order.
                var pos = vm.GetPictureGridIndexes(this.GridPictures.Children.Count);

                var subGrig = new Grid();
                subGrig.Children.Add(
                    new ActivityIndicator
                    {
                        IsRunning = true,
                        MinimumHeightRequest = 50,
                        WidthRequest = 50,
                        VerticalOptions = LayoutOptions.Center,
                        HorizontalOptions = LayoutOptions.Center,
                    });

                // The factory opens a new stream on every call, so the image can be loaded again
                // without reusing a disposed stream.
                var image = new Image
                {
                    Source = ImageSource.FromStream(() => new MemoryStream(pic.Bild)),

                };

                var gs = new TapGestureRecognizer();
                gs.Command = this.OpenPictureCommand;
                gs.CommandParameter = pic;
                image.GestureRecognizers.Add(gs);

                // A row is added only when the target row index is past the last existing row.
                // Because rows grow one at a time, the new row lands exactly at pos.Item2.
                if ((this.GridPictures.RowDefinitions.Count - 1) < pos.Item2)
                    this.GridPictures.RowDefinitions.Add(new RowDefinition
                    {
                        Height = (double)(106)
                    });

                subGrig.Children.Add(image);
                this.GridPictures.Children.Add(subGrig, pos.Item1, pos.Item2);
            }

            this.PositionArtikelInfoArtikelBild.BindingContext = vm;
        }

        private async Task<Dictionary<string, PalettenBestandItem>> InitPalettenBestandData(bool initBestandVater)
        {
            if (initBestandVater)
            {
                // A cached but empty dictionary does not count as loaded, so a pallet stock with
                // no entries is fetched again on every visit to the tab.
                if (_palettenBestandVater != null && _palettenBestandVater.Any()) return _palettenBestandVater;

                var bestand = await new PalettenService(Navigation).GetPalettenBestandVater(this.MdeBelegPosition.Artikelnummer, this.MdeBelegPosition.AuspraegungID, 0, this.MdeBelegPosition.MengeArt.GetValueOrDefault());
                if (_palettenBestandVater == null) _palettenBestandVater = new Dictionary<string, PalettenBestandItem>();

                // ToDictionary throws on a duplicate VersandeinheitDisplay, so each pallet must
                // have a unique display key. Insertion follows Kurzbezeichnung order, and the list
                // fills from Values in that order.
                return _palettenBestandVater = bestand.OrderBy(a => a.Kurzbezeichnung).ToDictionary(a => a.VersandeinheitDisplay);
            }
            else
            {
                if (_palettenBestand != null && _palettenBestand.Any()) return _palettenBestand;

                var bestand = await new PalettenService(Navigation).GetPalettenBestand(this.MdeBelegPosition.Artikelnummer, this.MdeBelegPosition.AuspraegungID, 0, this.MdeBelegPosition.MengeArt.GetValueOrDefault());
                if (_palettenBestand == null) _palettenBestand = new Dictionary<string, PalettenBestandItem>();

                // Same rules as the Vater branch: keys must be unique, entries come sorted by
                // Kurzbezeichnung, and an empty result is fetched again next time.
                return _palettenBestand = bestand.OrderBy(a => a.Kurzbezeichnung).ToDictionary(a => a.VersandeinheitDisplay);
            }
        }

        private async Task<IEnumerable<ArtikelPicturetem>> InitArtikelPictures()
        {
            // A loaded result, even an empty one, is kept for the life of the page. A failed load
            // leaves _pictures null, so the next visit tries again.
            if (_pictures != null) return _pictures;

            try
            {
                var srv = new ArtikelDataProvider(this.Navigation);
                this._pictures = await srv.GetPictures(this.MdeBelegPosition.Artikelnummer, this.MdeBelegPosition.AuspraegungID);

                // Null is replaced with an empty sequence so the caller's AddRange has something
                // to iterate.
                if (_pictures == null)
                    _pictures = Enumerable.Empty<ArtikelPicturetem>();
            }
            catch (Exception)
            {
                throw;
            }

            return _pictures;
        }

        /// <summary>
        /// OnCurrentPageChanged is async void, so every exception must be caught here. An exception
        /// that escapes would not reach any caller.
        /// </summary>
#if OTHER_VERSION // other version of the tab loader (its tabs ChargenBestand/Seriennummernbestand are not the ones this version's constructor adds); built: OnCurrentPageChanged in BelegPositiondetailsPage.cs
        protected override async void OnCurrentPageChanged()
        {
            try
            {
                // Exactly one of these checks matches the selected tab. Data loads the first time
                // a tab is shown, not when the page opens.
                if (this.CurrentPage == this.PositionArtikelInfoLagerbestand) await InitArtikelBestandData();
                if (this.CurrentPage == this.PositionArtikelInfoChargenBestand) await InitChargenBestandData();
                if (this.CurrentPage == this.PositionArtikelInfoSeriennummernbestand) await InitSerienNrBestand();

                if (this.CurrentPage == this.PositionArtikelInfoPalettenbestand) await InitPalettenbestand(false);
                if (this.CurrentPage == this.PositionArtikelInfoPalettenbestandVater) await InitPalettenbestand(true);

                if (this.CurrentPage == this.PositionArtikelInfoChargenErfasst) InitChargenMdeBelegPosition();
                if (this.CurrentPage == this.PositionArtikelInfoSeriennummernErfasst) InitSeriennummernMdeBelegPosition();

                if (this.CurrentPage == this.PositionArtikelInfoArtikelBild) await InitPictures();
            }
            catch (Exception ex)
            {
                new MdeBaseViewModel().ShowError(ex.Message);
            }
            finally { }
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls ListLagerbestand_ItemTapped
        private void ListLagerbestand_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            PositionInfoLagerbestandItemViewModel item = e.Item as PositionInfoLagerbestandItemViewModel;

            // Warehouse stock allows only one selection. Tapping the selected row clears it and
            // hides the submit bar, and tapping any other row clears all rows first.
            if (item.Selected)
            {
                item.Selected = !item.Selected;
                item.IconCode = "";
                this.SubmitLagerplatzBar.IsVisible = false;
            }
            else
            {
                foreach (var i in this.ListLagerbestand.ItemsSource)
                {
                    item = i as PositionInfoLagerbestandItemViewModel;
                    item.Selected = false;
                    item.IconCode = "";
                }

                // The loop variable overwrote item, so the tapped row is read again from the
                // event.
                item = e.Item as PositionInfoLagerbestandItemViewModel;
                item.Selected = true;
                item.IconCode = "";
                this.SubmitLagerplatzBar.IsVisible = true;
            }
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls ListPalettenLagerbestand_ItemTapped
        private void ListPalettenLagerbestand_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            PositionInfoPalettenbestandItemViewModel item = e.Item as PositionInfoPalettenbestandItemViewModel;
            try
            {
                // Pallet lists allow multiple selection. A tap toggles only the tapped row.
                if (item.Selected)
                {
                    item.Selected = !item.Selected;
                    item.IconCode = "";
                }
                else
                {
                    item = e.Item as PositionInfoPalettenbestandItemViewModel;
                    item.Selected = true;
                    item.IconCode = "";
                }
            }
            finally
            {
                // This runs in finally, so the bar matches the current selection even if toggling
                // the row threw. The bar stays visible while at least one pallet is selected.
                this.SubmitPalettenBestandBar.IsVisible = _palettenbestandViewModel.PosInfoPalettenbestandList.Any(a => a.Selected);
            }
        }
#endif

#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls ListPalettenLagerbestandVater_ItemTapped
        private void ListPalettenLagerbestandVater_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            PositionInfoPalettenbestandItemViewModel item = e.Item as PositionInfoPalettenbestandItemViewModel;
            try
            {
                if (item.Selected)
                {
                    item.Selected = !item.Selected;
                    item.IconCode = "";
                }
                else
                {
                    item = e.Item as PositionInfoPalettenbestandItemViewModel;
                    item.Selected = true;
                    item.IconCode = "";
                }
            }
            finally
            {
                // Same rule for the Vater list: the bar is visible while any of its pallets is
                // selected.
                this.SubmitPalettenBestandVaterBar.IsVisible = _palettenbestandVaterViewModel.PosInfoPalettenbestandList.Any(a => a.Selected);
            }
        }
#endif
    }
}
