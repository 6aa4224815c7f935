/*
 * Builds a tile menu of document-type display groups, one colored button per group laid out in a
 * grid, and opens the document types of the tapped group. InitLayout stores the groups and places
 * the buttons, with the nested position calculator giving each button its row, column and span.
 * Tapping a tile, or appearing with exactly one group, runs DoAsync, which loads the group's
 * document types and pushes a selection page. Choosing a type there reloads it, checks the client
 * version and other devices' use of it, then runs a builder's Prepare, StartWorkflow and
 * RefreshMdeGeraeteUsageDetails in that order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

using belnetor.Extensions.Http;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Tools;
using belnetor.Mde.Next.ViewModels;

using MvvmHelpers.Commands;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BelegartenAnzeigeGruppePage : ContentPage
    {
        private ICommand _logoutCommand;
        private readonly MainFlyoutPage _parent;
        private ISettingsService _settingsService;
        private List<MdeBelegartenAnzeigegruppeItem> _anzeigeGruppen;

        public static Action AndroidActionRegisterToolbar { get; set; }
        /// <summary>
        /// The setter raises a change notification so bindings to the logout command pick up a
        /// replaced command.
        /// </summary>
        public ICommand LogoutCommand
        {
            get
            {
                
                return _logoutCommand;
            }

            set
            {
                _logoutCommand = value;
                OnPropertyChanged("LogoutCommand");
            }
        }

        public ISettingsService SettingsService
        {
            get
            {
                // Resolved from the service provider on first access and cached for all later
                // calls.
                if(_settingsService == null) _settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
                return _settingsService;
            }
        }
        
        public BelegartenAnzeigeGruppePage(MainFlyoutPage parent)
        {
            InitializeComponent();
            _parent = parent;

            // Clears the stored user before the parent shows a fresh login page.
            LogoutCommand = new AsyncCommand(async () =>
            {
                var settingsService = Startup.ServiceProvider.GetService<ISettingsService>();
                settingsService.MdeUser = null;
                await parent.LookUpDetailPage(new LoginPage(parent));
            });
        }

        protected override async void OnAppearing()
        {
            base.OnAppearing();
            // Invoked on every appearance when the static hook has been set; nothing happens when
            // it is null.
            AndroidActionRegisterToolbar?.Invoke();
            // Marks the menu as being in the document area while this page is visible;
            // OnDisappearing resets it.
            _parent.MenuPage.InBelegBereich = true;
            // With exactly one group the tile step is skipped and that group opens directly. This
            // depends on InitLayout having run before the page appears, since the list is null
            // until then.
            if (_anzeigeGruppen?.Count == 1) await DoAsync(_anzeigeGruppen[0].ID, _anzeigeGruppen[0].Matchcode);
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            _parent.MenuPage.InBelegBereich = false;
        }

        /// <summary>
        /// A null list leaves the grid empty, and a column count of zero or less falls back to two
        /// columns.
        /// </summary>
        public void InitLayout(List<MdeBelegartenAnzeigegruppeItem> items, int countColumns)
        {
            if(items == null) return;
            _anzeigeGruppen = items;
            if(countColumns <= 0) countColumns = 2;

            GridPosCalculator posCalculator = new GridPosCalculator(items.Count, countColumns);

            foreach (MdeBelegartenAnzeigegruppeItem item in items)
            {
                // The translated group name is mapped to a localized area name, and a blank name
                // falls back to the symbol type. This display text is also what DoAsync receives
                // as the group's name.
                string matchcode = GetMatchcode(SettingsService.GetTranslation(item.Matchcode), item.SymbolTyp);

                BelegBereichButton button = new BelegBereichButton
                {
                    TitleText = matchcode,
                    ButtonColor = !string.IsNullOrWhiteSpace(item.FarbeIdHex) ? Color.FromHex(item.FarbeIdHex) : GetColor(item.SymbolTyp),
                    IconCode = GetIcon(item.SymbolTyp),
                    TappedCommand = new AsyncCommand(async () => await DoAsync(item.ID, matchcode))
                };

                // Next must run before the position is read, because the calculator starts one
                // column before the first cell.
                posCalculator.Next();
                Grid.SetColumn(button, posCalculator.Col);
                Grid.SetRow(button, posCalculator.Row);
                // A span is set only when the calculator reports one, so most buttons keep the
                // default single column.
                if (posCalculator.ColSpan > 0) Grid.SetColumnSpan(button, posCalculator.ColSpan);
                AnzeigeGruppeGrid.Children.Add(button);
            }
        }

        /// <summary>
        /// Runs the query and the page push. The nested tap handler runs later, after this method
        /// has already returned, so it has its own try/catch; the outer handlers here cannot see
        /// its exceptions.
        /// </summary>
        private async Task DoAsync(int anzeigeGruppe, string mathcode)
        {
            try
            {
                // Maintenance users pass null instead of their user name to the query.
                string userName = (SettingsService.MdeUser.IstWartungBool ? null : SettingsService.MdeUser.UserName);
                var belegarten = MdeBelegartenData.Get(SettingsService.LocalConnection, null, SettingsService.Mandant, anzeigeGruppe, userName, SettingsService.MdeUser.Arbeitsplatz).OrderBy(b => b.Anzeigeindex);
                // An empty result shows the missing-rights error instead of an empty selection
                // page.
                if (!belegarten.Any())
                {
                    new MdeBaseViewModel(Navigation).ShowError(AppResources.ErrorNoRight);
                    return;
                }

                BelegartPage page = new BelegartPage(belegarten.ToList())
                {
                    BelegartBereich = SettingsService.GetTranslation(mathcode),
                    BelegartTapped = async belegart =>
                    {
                        try
                        {
                            if (belegart == null) return;
                            // !!Wichtig!! - Filtert die entsprechende Belegart nochmals expliziet ohne Benutzerdaten anstatt einfach befüllte Objeckt aus Liste selektieren
                            // -> SollbelegPositionen werden nur hertasuziehen, wenn der zusätzlichen Filter (DB-Feld) für SollbelegPositioneb dürchläuft
                            //     das bedeutet aber auch, der Benutzer hat keine Rechte im Hintergrund auf diese Positionen zuzugreifen!!
                            belegart = MdeBelegartenData.Get(SettingsService.LocalConnection, null, new Dictionary<string, object>
                            {
                                {"Kennzeichen", belegart.Kennzeichen},
                                {"Mandant", SettingsService.SelectedConnection.ManId}
                            }).FirstOrDefault();
                            if (belegart == null)
                            {
                                new MdeBaseViewModel(Navigation).ShowError(AppResources.ErrorNoRight);
                                return;
                            }

                            await ValidateSoftwareVersion();
                            if (!await ValidateBelegartChoise(SettingsService, belegart)) return;
                            // When bit value 8 is set in the quantity suggestion mode, the type's
                            // article list is replaced with a freshly loaded one before the
                            // builder uses it.
                            if (belegart != null && ((belegart.MengenVorschlagModus & 8) != 0))
                            {
                                belegart.Artikeln.Clear();
                                belegart.Artikeln.AddRange(await new BelegartenArtikelDataProvider(Navigation).Get(belegart.Kennzeichen));
                            }
                            // The builder steps are awaited in sequence, so the workflow starts
                            // only after preparation has finished.
                            MdeBelegBuilderBase builder = MdeBuilderFactory.GetMdeBuilder(Navigation, belegart);
                            await builder.Prepare();
                            await builder.StartWorkflow();
                            await builder.RefreshMdeGeraeteUsageDetails();
                        }
                        catch (NoConnectionException)
                        {
                            new MdeBaseViewModel(Navigation).ShowError(AppResources.ErrorNoConnection);
                        }
                        catch (NotImplementedException e)
                        {
                            new MdeBaseViewModel(Navigation).ShowError(e.Message);
                        }
                        catch (Exception e)
                        {
                            new MdeBaseViewModel(Navigation).ShowError(e.Message);
                        }
                    }
                };
                await Navigation.PushAsync(page);
            }
            catch (NotImplementedException)
            {
                // Shows the area name in the not-supported message.
                new MdeBaseViewModel(Navigation).ShowError(string.Format(AppResources.ErrorBereichNotSupported, mathcode));
            }
            catch (Exception e)
            {
                new MdeBaseViewModel(Navigation).ShowError(e.Message);
            }
        }

        /// <summary>
        /// Returns true, allowing the selection, unless the type is a target document with a
        /// non-zero lock mode and at least one other device is using it. Device IDs are compared
        /// case-insensitively against this device's ID. For example, if devices "A" and "b" use the
        /// type and this device is "B", the snackbar lists "A" and the method returns false.
        /// </summary>
        private async Task<bool> ValidateBelegartChoise(ISettingsService settingsService, MdeBelegartenItem mdeBelegart)
        {
            if (!mdeBelegart.IstSollBelegBool) return true;
            if (mdeBelegart.SollbelegSperrModus.GetValueOrDefault() == 0) return true;

            var geraete = await new MdeGeraeteDataProvider(Navigation).GetUsedMdeDevices
                (settingsService.MdeUser.UserName, mdeBelegart.Kennzeichen);

            // A null device list counts as no conflict.
            if (geraete == null) return true;

            string devices = string.Join(", ", geraete.
                    Where(a => a.MachineID.ToLower() != settingsService.DeviceService.MachineId().ToLower()).
                    Select(a => a.MachineID).
                    ToArray());

            if (string.IsNullOrWhiteSpace(devices)) return true;

            await new MdeBaseViewModel(Navigation).ShowErrorSnackbarAsync(AppResources.ErrorBelegartUsedOnOtherDevice,
                AppResources.Device + ": " + devices);
            return false;
        }

        /// <summary>
        /// A version mismatch only shows a warning; the caller continues either way.
        /// </summary>
        private async Task ValidateSoftwareVersion()
        {
            string err = await new UpdateManager(Navigation).ValidateClientVersionToServerVersion();
            if (err != null) new MdeBaseViewModel(Navigation).ShowExclamation(err);
        }
        /// <summary>
        /// Symbol types 1 through 8 each have their own glyph, and any other value, including null,
        /// gets the fallback glyph.
        /// </summary>
        private static string GetIcon(short? iconType)
        {
            if (iconType == 1) return "\ue854";
            if (iconType == 2) return "\uea12";
            if (iconType == 3) return "\ue558";
            if (iconType == 4) return "\uebbc";
            if (iconType == 5) return "\ue54e";
            if (iconType == 6) return "\ue873";
            if (iconType == 7) return "\uea3a";
            if (iconType == 8) return "\ue425";
            return "\ueb8b";
        }
        /// <summary>
        /// Used only when the item has no hex color of its own. Each symbol type reads a named
        /// color from the application resources, and unknown types share the special-documents
        /// color, so those keys must exist in the resources.
        /// </summary>
        private static Color GetColor(short? iconType)
        {
            if (iconType == 1) return (Color)Application.Current.Resources["Einkauf"];
            if (iconType == 2) return (Color)Application.Current.Resources["Verkauf"];
            if (iconType == 3) return (Color)Application.Current.Resources["Lager"];
            if (iconType == 4) return (Color)Application.Current.Resources["Produktion"];
            if (iconType == 5) return (Color)Application.Current.Resources["Etikettierung"];
            if (iconType == 6) return (Color)Application.Current.Resources["Sonderbelege"];
            if (iconType == 7) return (Color)Application.Current.Resources["QS"];
            if (iconType == 8) return (Color)Application.Current.Resources["BDE"];
            return (Color)Application.Current.Resources["Sonderbelege"];
        }
        /// <summary>
        /// Known area names are matched case-insensitively and replaced by their localized resource
        /// text; any other non-blank name is returned unchanged.
        /// </summary>
        private static string GetMatchcode(string matchcode, short? iconType)
        {
            if (string.IsNullOrWhiteSpace(matchcode)) return GetMatchcode(iconType);
            if (matchcode.ToLower() == "einkauf") return AppResources.BelegbereichEK;
            if (matchcode.ToLower() == "verkauf") return AppResources.BelegbereichVK;
            if (matchcode.ToLower() == "lager") return AppResources.BelegbereichLager;
            if (matchcode.ToLower() == "produktion") return AppResources.BelegbereichPPS;
            if (matchcode.ToLower() == "etikettierung") return AppResources.BelegbereichEtikettierung;
            if (matchcode.ToLower() == "sonderbelege") return AppResources.BelegbereichSonder;
            if (matchcode.ToLower() == "qs") return AppResources.BelegbereichQS;
            if (matchcode.ToLower() == "bde") return AppResources.BelegbereichBDE;
            return matchcode;
        }
        /// <summary>
        /// Maps symbol types 1 through 8 to localized area names in the same order as GetColor, and
        /// defaults to the special-documents name.
        /// </summary>
        private static string GetMatchcode(short? iconType)
        {
            if (iconType == 1) return AppResources.BelegbereichEK;
            if (iconType == 2) return AppResources.BelegbereichVK;
            if (iconType == 3) return AppResources.BelegbereichLager;
            if (iconType == 4) return AppResources.BelegbereichPPS;
            if (iconType == 5) return AppResources.BelegbereichEtikettierung;
            if (iconType == 6) return AppResources.BelegbereichSonder;
            if (iconType == 7) return AppResources.BelegbereichQS;
            if (iconType == 8) return AppResources.BelegbereichBDE;
            return AppResources.BelegbereichSonder;
        }

        /// <summary>
        /// Fills the grid row by row, left to right. With several columns, only the last item can
        /// span: it stretches over the rest of its row. For example, with 5 items in 2 columns the
        /// fifth item lands at row 2, column 0 with span 2, while with 4 items the last one fills
        /// column 1 and gets no span.
        /// </summary>
        private class GridPosCalculator
        {
            private readonly int _columns;
            /// <summary>
            /// Counts calls to Next so the calculator can tell when it has reached the last item of
            /// Count.
            /// </summary>
            private int _counter = 0;

            public int Row { get; private set; }
            public int Col { get; private set; }
            public int ColSpan { get; private set; }
            public int Count { get; private set; }
            public GridPosCalculator(int count, int columns)
            {
                Count = count;
                _columns = columns;
                Row = 0;
                // Starting at -1 lets the first Next place the first item at column 0.
                Col = -1;
            }
            public void Next()
            {
                _counter++;
                Col++;
                if (Col > _columns - 1)
                {
                    Col = 0;
                    Row++;
                }

                // With a single column every item reports a span of 2.
                if (_columns == 1) ColSpan = 2;
                else
                {
                    if (_counter == Count)
                    {
                        // Counts the columns left free to the right of the last item; a positive
                        // value widens that item to cover them.
                        int tmp = _columns - (Col+1);
                        if (tmp > 0) ColSpan = tmp + 1;
                    }
                }
            }
        }
    }
}
