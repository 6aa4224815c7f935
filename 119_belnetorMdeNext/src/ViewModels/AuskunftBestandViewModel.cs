/*
 * Drives a stock information page that works from either a storage location or an article.
 * Location input, typed or picked, goes through HandleLagerPlatzInput: the builder may rewrite it,
 * a barcode parse may swap in a NatoStockNumber, and the resolved location's articles are
 * requested from ArtikelBestandDataProvider. Article input goes through HandleArtikelInput: the
 * builder and barcode parse may rewrite it, the article is looked up, and a position details page
 * is pushed. Each handler builds a fresh builder via GetMdeBuilder, and each clears its input
 * field when it finishes.
 */
using belnetor.Mde.Next.DataProviders;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Threading.Tasks;

using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Extensions.Data;
using System.Linq;
using belnetor.Extensions.Data.FromSage;
using System.Collections.Generic;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Views;

namespace belnetor.Mde.Next.ViewModels
{
    public class AuskunftBestandViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Passed to every data provider and builder created here, and used to push the details
        /// page.
        /// </summary>
        internal INavigation _navigation;
        public AuskunftBestandViewModel(INavigation nav)
        {
            _navigation = nav;

            // Opens a location picker filtered by the current Lagerkennung; when the user picks a
            // location, its short name replaces the input before the normal location handling
            // runs.
            SelectLagerPlatzCommand = new AsyncCommand(async () =>
            {
                try
                {
                    var service = new LagerplatzDataProvider(_navigation);
                    var item = await service.SearchAsync(1, 1000, Lagerkennung, true);
                    if (item != null)
                    {
                        Lagerkennung = item.Kurzbezeichnung;
                        await HandleLagerPlatzInput();
                    }

                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
            // Blank or whitespace input is ignored, so no lookup runs and no error is shown.
            SubmitLagerPlatzCommand = new AsyncCommand(async () =>
            {
                try
                {
                    await Task.Delay(1);
                    if (!string.IsNullOrWhiteSpace(Lagerkennung))
                    {
                        await HandleLagerPlatzInput();
                    }

                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            // IsBusy guards only this command, so a second tap while the picker is open returns at
            // once; the finally block clears the flag even when the lookup throws.
            SelectArtikelCommand = new AsyncCommand( async () =>  

            {
                try
                {
                    if (IsBusy)
                        return;

                    IsBusy = true;

                    var service = new ArtikelDataProvider(_navigation)
                    {
                        Title = AppResources.CaptionSelectArtikel
                    };


                    var artikelVariant = await service.LookupAsync(0, 0, Artikelnummer, true, true);
                    if (artikelVariant != null)
                    {
                        // Joins the article number and the variant id with a colon, for example
                        // article 4711 with variant 3 gives "4711:3", which is then handled like
                        // typed input.
                        Artikelnummer = $"{artikelVariant.Item1.Artikelnummer}:{artikelVariant.Item2.AuspraegungID}";
                        await HandleArtikelInput();
                    }

                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
                finally
                {
                    IsBusy = false;
                }
            });

            SubmitArtikelCommand = new AsyncCommand(async () =>
            {
                try
                {
                    await Task.Delay(1);
                    if (!string.IsNullOrWhiteSpace(Artikelnummer))
                    {
                        await HandleArtikelInput();
                    }

                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
        }

        /// <summary>
        /// Returns false when the barcode parse, the location search or any other call fails, and
        /// true otherwise. The outer finally waits 100 ms and clears Lagerkennung on every path,
        /// including the early return when no location is found.
        /// </summary>
        private async Task<bool> HandleLagerPlatzInput()
        {
            try
            {
                try
                {
                    var mdeBuilder = GetMdeBuilder();

                    var response = await mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputLagerplatz, Lagerkennung);
                    // When the builder maps the input to a location id, the id text replaces the
                    // input, so the barcode parse below runs on the id.
                    if (response != null && response.LagerPlatzID.HasValue)
                        Lagerkennung = response.LagerPlatzID.ToString();

                    var barcodeResult = await ScannerInputService.Parse(ScanField.Lagerplatz, Lagerkennung, mdeBuilder.MdeBelegart);

                    // A NatoStockNumber found in the barcode becomes the search key; otherwise the
                    // current Lagerkennung is searched as it stands.
                    var kb = barcodeResult.ContainsKey("NatoStockNumber") ? barcodeResult["NatoStockNumber"] : this.Lagerkennung;

                    var lpService = new LagerplatzDataProvider(_navigation);
                    var lp = await lpService.SearchAsync(1, 1000, kb, false);

                    if (lp == null)
                    {
                        // The message quotes Lagerkennung, which at this point may hold the
                        // builder's id rather than the text the user typed.
                        ShowError(string.Format(AppResources.ErrorLagerplatzFailedToInit, Lagerkennung));
                        Lagerkennung = null;
                        return false;
                    }

                    // A new position is built here just to derive LagerPlatzID from the found
                    // location through SetLagerplatz.
                    var mdePosition = new MdeBelegPosition();
                    mdePosition.SetLagerplatz(lp);

                    var artBestService = new ArtikelBestandDataProvider(_navigation);

                    var ret = await artBestService.RequestArtikelToLagerplatz(mdePosition.LagerPlatzID, ArtikelMengenart.Varchar, Title, lp.Kurzbezeichnung, false);
                }
                catch (BarCodeParserException bex)
                {
                    ShowError(AppResources.ErrorInvalidInput + " " + bex.Message);
                    return false;
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message ?? "");
                    return false;
                }

            }
            finally
            {
                await Task.Delay(100);
                Lagerkennung = null;
            }

            return true;
        }
        /// <summary>
        /// The input passes through up to three rewrites before the lookup: from the builder
        /// response, then a GTIN, then a barcode article number. Any failure shows an invalid-input
        /// message, and the finally block clears Artikelnummer on every path.
        /// </summary>
        private async Task HandleArtikelInput()
        {
            var mdeBuilder = GetMdeBuilder();
            try
            {
                var response = await mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputArtikel, Artikelnummer);
                if (response != null)
                {
                    // Response input is taken only when it differs from the current text
                    // regardless of case; a returned Artikelnummer is assigned afterwards, so it
                    // wins over the input.
                    if (!String.IsNullOrWhiteSpace(response.Input) && response.Input.ToLower() != Artikelnummer.ToLower())
                        Artikelnummer = response.Input;
                    if (!String.IsNullOrWhiteSpace(response.Artikelnummer))
                        Artikelnummer = response.Artikelnummer;
                }

                var barcodeResult = await ScannerInputService.Parse(ScanField.Artikelnummer, ArtikelnummerScanned, mdeBuilder.MdeBelegart);

                // GTIN is applied first, so a barcode holding both a GTIN and an Artikelnummer
                // without an AuspraegungId ends up with the Artikelnummer.
                if (barcodeResult.ContainsKey("GTIN"))
                    Artikelnummer = barcodeResult["GTIN"];

                // An Artikelnummer that comes with an AuspraegungId does not replace the current
                // input.
                if (barcodeResult.ContainsKey("Artikelnummer") && !barcodeResult.ContainsKey("AuspraegungId"))
                    Artikelnummer = barcodeResult["Artikelnummer"];

                var artService = new ArtikelDataProvider(_navigation)
                {
                    Title = AppResources.CaptionSelectArtikel
                };

                var artikel = await artService.LookupAsync(0, 0, Artikelnummer, true, false);

                // A null result shows the error with the unresolved input and ends without
                // navigating.
                if (artikel == null)
                {
                    ShowError(string.Format(AppResources.ErrorArtikelEanNveFailedToInit, Artikelnummer));
                    Artikelnummer = null;
                    return;
                }

                // Item1 and Item2 of the lookup result, the article and its variant as in
                // SelectArtikelCommand, seed a new position through the builder.
                var mdePos = await mdeBuilder.InitMdebelegPosition(artikel.Item1, artikel.Item2, null, null);

                var subTitle = string.Join(AppResources.TrennzeichenPunkt, mdePos.Artikelnummer, mdePos.Bezeichnung1);
                var page = new BelegPositiondetailsPage(mdeBuilder, mdePos, null, AppResources.CaptionArtikelInformation, subTitle);
                // User fields are set up before PushAsync, so the page already has them when it
                // opens.
                await page.InitUserFieldsMdeBelegPosition();

                await _navigation.PushAsync(page);
            }
            catch (BarCodeParserException bex)
            {
                ShowError(AppResources.ErrorInvalidInput + ": " + bex.Message);
                return;
            }
            catch (Exception ex)
            {
                ShowError(AppResources.ErrorInvalidInput + ": " + ex.Message);
                return;
            }
            finally
            {
                Artikelnummer = null;
            }
        }
        /// <summary>
        /// Creates a new builder on every call, for a catch-all Belegart with Kennzeichen "*", no
        /// properties, no articles and fixed detail tab lists. It calls InitBelegTest before
        /// returning, so no builder state carries over between inputs.
        /// </summary>
        private MdeBelegBuilderSonder GetMdeBuilder()
        {
            var mdeBuilder = new MdeBelegBuilderSonder(_navigation, new MdeBelegartenItem
            {
                Kennzeichen = "*",
                Bezeichnung = "<alle MDE-Belegarten>",
                MengeArt = 3,
                Eigenschaften = new Dictionary<int, string>(),
                Artikeln = new List<MdeBelegartenArtikelItem>(),
                PositionInfoDetailAnzeige = "tabAeltestesMHD;tabAeltesteSerienNr;tabLagerbestand;tabVersandeinheitenbestand;tabVersandeinheitenbestandVater",
                BelegInfoDetailAnzeige = "tabBelegInfo;tabMemo;tabUserFieldsBeleg",

            });

            mdeBuilder.InitBelegTest();
            return mdeBuilder;
        }

        public IAsyncCommand SelectArtikelCommand { get; set; }
        public IAsyncCommand SubmitArtikelCommand { get; set; }
        public IAsyncCommand SelectLagerPlatzCommand { get; set; }
        public IAsyncCommand SubmitLagerPlatzCommand { get; set; }

        string _lagerkennung;
        string _artikelnummer;
        string _artikelnummerScanned;

        public string Lagerkennung
        {
            get => _lagerkennung;
            set
            {
                _lagerkennung = value;
                OnPropertyChanged("Lagerkennung");
            }
        }
        public string Artikelnummer
        {
            get => _artikelnummer;
            set
            {
                _artikelnummer = value;
                OnPropertyChanged("Artikelnummer");
            }
        }

        public string ArtikelnummerScanned
        {
            get => _artikelnummerScanned;
            set
            {
                _artikelnummerScanned = value;
                OnPropertyChanged("ArtikelnummerScanned");
            }
        }
    }
}
