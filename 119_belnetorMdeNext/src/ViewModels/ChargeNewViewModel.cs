/*
 * Drives the page for entering a new or existing batch for a document position. It shows the batch
 * number, external number, best-before date and quantity, validates them, and hands the result
 * back to the owning ChargeBestandViewModel. The constructor builds a ChargenConfig from the
 * parent's article, fills defaults into the proposed item and copies it into the bindable
 * properties with Charge2Form; Form2Charge later copies the edited values back into Charge. Each
 * entry field has a submit command that lets _mdeBuilder process and validate the input, then
 * calls SetFocus so the view can move on. SubmitCommand parses the quantity, checks the form,
 * requests analyses, adds a ChargeBestandItemViewModel to the parent and pops the page.
 */
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using Xamarin.Forms;
using belnetor.Mde.Next.DataProviders;
using System;
using MvvmHelpers.Commands;

namespace belnetor.Mde.Next.ViewModels
{
        public class ChargeNewViewModel : MdeBaseViewModel
        {
            private readonly MdeBelegBuilderBase _mdeBuilder;
            private readonly MdeBelegPosition _mdePos;
            /// <summary>
            /// Invoked with the current config after each field submit so the view can decide which
            /// entry gets focus next; it may stay null, since every call uses ?.Invoke.
            /// </summary>
            public Action<ChargenConfig> SetFocus { get; set; }

            /// <summary>
            /// Owning list view model; it must be non-null because the constructor, Charge2Form and
            /// the commands read its article data, storage place and RestMenge, and SubmitCommand
            /// adds the finished item to it.
            /// </summary>
            private ChargeBestandViewModel Parent { get; set; }

            #region Commands for UI

            /// <summary>
            /// Every command below is created in InitProperties, so all of them stay null on an
            /// instance built with the parameterless constructor.
            /// </summary>
            public ICommand SubmitChargenummerCommand { get; set; }
            public ICommand SubmitChargeExternCommand { get; set; }
            public ICommand UnfocusedMengeCommand { get; set; }
            public ICommand SubmitMengeCommand { get; set; }
            public ICommand SubmitMhdCommand { get; set; }
            public ICommand SubmitCommand { get; set; }
            
            #endregion

            #region Properties for UI

            private string _chargennummer;
            public string Chargenummer
            {
                get => _chargennummer;
                set
                {
                    _chargennummer = value;
                    OnPropertyChanged(nameof(Chargenummer));
                }
            }

            private bool _chargeHasError;
            public bool ChargeHasError
            {
                get => _chargeHasError;
                set
                {
                    _chargeHasError = value;
                    OnPropertyChanged(nameof(ChargeHasError));
                }
            }

            private string _chargeError;
            public string ChargeError
            {
                get => _chargeError;
                set
                {
                    _chargeError = value;
                    OnPropertyChanged(nameof(ChargeError));
                }
            }

            private string _chargennummerExtern;
            public string ChargenummerExtern
            {
                get => _chargennummerExtern;
                set
                {
                    _chargennummerExtern = value;
                    OnPropertyChanged(nameof(ChargenummerExtern));
                }
            }

            private DateTime? _verfallsdatum;
            public DateTime? Verfallsdatum
            {
                get => _verfallsdatum;
                set
                {
                    _verfallsdatum = value;
                    OnPropertyChanged(nameof(Verfallsdatum));
                }
            }

            private DateTime? _erstelltDatum;
            public DateTime? ErstelltDatum
            {
                get => _erstelltDatum;
                set
                {
                    _erstelltDatum = value;
                    OnPropertyChanged(nameof(ErstelltDatum));
                }
            }

            private bool _mhdHasError;
            public bool MhdHasError
            {
                get => _mhdHasError;
                set
                {
                    _mhdHasError = value;
                    OnPropertyChanged(nameof(MhdHasError));
                }
            }

            private string _mhdErrorMessage;
            public string MhdErrorMessage
            {
                get => _mhdErrorMessage;
                set
                {
                    _mhdErrorMessage = value;
                    OnPropertyChanged(nameof(MhdErrorMessage));
                }
            }

            private string _mengeBezeichnung;
            public string MengeBezeichnung
            {
                get => _mengeBezeichnung;
                set
                {
                    _mengeBezeichnung = value;
                    OnPropertyChanged(nameof(MengeBezeichnung));
                }
            }

            /// <summary>
            /// Gibt die Übergebene Menge heraus, die NICHT formatiert ist, 
            /// keinen Dezimalstellenbasis-Begrenzung hat und ein '.' als Dezimaltrenner verwendet.
            /// Ist nullable, solange keine Menge eingegeben wurde.
            /// </summary>
            private decimal? _menge;
            public decimal? Menge
            {
                get => _menge;
                set
                {
                    _menge = value;
                    OnPropertyChanged(nameof(Menge));
                }
            }

            private string _mengeShown;
            /// <summary>
            /// Holds the quantity text as typed or as reformatted; every set also raises RestMenge
            /// and RestColor so the remaining-quantity display is re-read from Parent.
            /// </summary>
            public string MengeShown
            {
                get => _mengeShown;
                set
                {
                    _mengeShown = value;
                    OnPropertyChanged(nameof(MengeShown));
                    OnPropertyChanged(nameof(RestMenge));
                    OnPropertyChanged(nameof(RestColor));
                }
            }

            /// <summary>
            /// Read through from Parent, or zero when there is no parent; assigning any value only
            /// raises the change notification.
            /// </summary>
            public decimal RestMenge
            {
                get => Parent?.RestMenge ?? decimal.Zero;
                set => OnPropertyChanged(nameof(RestMenge));
            }

            public Color RestColor
            {
                get
                {
                    // A zero remainder maps to the "Success" resource, a negative one to "Error"
                    // and a positive one to "SuccessLight"; these keys must exist in the
                    // application resources for the cast to succeed.
                    if (RestMenge == decimal.Zero)
                        return (Color) Application.Current.Resources["Success"];
                    else if (RestMenge < decimal.Zero)
                        return (Color) Application.Current.Resources["Error"];
                    else
                        return (Color) Application.Current.Resources["SuccessLight"];
                }
                set => OnPropertyChanged(nameof(RestColor));
            }


            /// <summary>
            /// Set in InitProperties before Charge2Form runs, because Charge2Form reads its
            /// MhdRequired flag.
            /// </summary>
            public ChargenConfig ChargenConfig { get; set; }

            /// <summary>
            /// The item being edited; Charge2Form replaces it, possibly with null, and Form2Charge
            /// creates one when it is null before writing the form values into it.
            /// </summary>
            public ChargeBestandItem Charge { get; set; }

            private bool _chargeExternReadonly;
            public bool ChargeExternReadonly
            {
                get => _chargeExternReadonly;
                set
                {
                    _chargeExternReadonly = value;
                    OnPropertyChanged(nameof(ChargeExternReadonly));
                }
            }


            private bool _chargeExternHasError;
            public bool ChargeExternHasError
            {
                get => _chargeExternHasError;
                set
                {
                    _chargeExternHasError = value;
                    OnPropertyChanged(nameof(ChargeExternHasError));
                }
            }

            private string _chargeExternError;
            public string ChargeExternErrorMessage
            {
                get => _chargeExternError;
                set
                {
                    _chargeExternError = value;
                    OnPropertyChanged(nameof(ChargeExternErrorMessage));
                }
            }



            private bool _mengeHasError;
            public bool MengeHasError
            {
                get => _mengeHasError;
                set
                {
                    _mengeHasError = value;
                    OnPropertyChanged(nameof(MengeHasError));
                }
            }


            private string _mengeError;
            public string MengeErrorMessage
            {
                get => _mengeError;
                set
                {
                    _mengeError = value;
                    OnPropertyChanged(nameof(MengeErrorMessage));
                }
            }


            private bool _chargeMHDReadonly;
            public bool ChargeMHDReadonly
            {
                get => _chargeMHDReadonly;
                set
                {
                    _chargeMHDReadonly = value;
                    OnPropertyChanged(nameof(ChargeMHDReadonly));
                }
            }

            #endregion


            /// <summary>
            /// Leaves all commands, ChargenConfig and Parent unset; only the other constructor
            /// prepares a usable instance.
            /// </summary>
            public ChargeNewViewModel()
            {
            }

            public ChargeNewViewModel(INavigation navigation, MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos,
                ChargeBestandViewModel parent, int autoCounter, ChargeBestandItem vorschlagCharge) : base(navigation)
            {
                Navigation = navigation;
                Parent = parent;
                _mdeBuilder = mdeBuilder;
                _mdePos = mdePos;

                //vorschlagCharge kann NULL kommen - neuer Bestand
                if (vorschlagCharge == null)
                    vorschlagCharge = new ChargeBestandItem();

                // InitProperties must run first: it creates ChargenConfig and fills a default
                // batch number and date into vorschlagCharge, which Charge2Form then shows while
                // reading ChargenConfig.MhdRequired.
                InitProperties(parent.ArtikelItem, vorschlagCharge, autoCounter);
                Charge2Form(vorschlagCharge);
            }


            private void InitProperties(ArtikelItem artItem, ChargeBestandItem vorschlagCharge, int autoCounter)
            {
                ChargenConfig = ChargenConfig.FromArtikel(artItem);

                // Only a blank number is replaced, and these defaults are written into the passed
                // item itself; with ChargenummerAuto off, CalculateChargenummer returns null, so
                // the number stays blank.
                if (string.IsNullOrWhiteSpace(vorschlagCharge.Charge))
                {
                    vorschlagCharge.Charge = ChargenConfig.CalculateChargenummer(autoCounter);
                }

                if (vorschlagCharge.Verfallsdatum.HasValue == false)
                    vorschlagCharge.Verfallsdatum = ChargenConfig.CalculateVerfallsdatum();

                SubmitChargenummerCommand = new AsyncCommand(async () =>
                {
                    try
                    {
                        // The builder may rewrite the typed number; a non-blank Charge in its
                        // response replaces Chargenummer before validation runs.
                        var response = await _mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputCharge,
                            Chargenummer, _mdePos);

                        if (response != null && !String.IsNullOrWhiteSpace(response.Charge) &&
                            !String.IsNullOrEmpty(response.Charge))
                            Chargenummer = response.Charge;

                        var srv = new ChargenDataProvider(Navigation);

                        // On failed validation Charge2Form(null) clears the fields and sets the
                        // "new" caption, then focus handling runs before returning.
                        if (!await _mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitCharge, Chargenummer, _mdePos))
                        {
                            Charge2Form(null);
                            SetFocus?.Invoke(ChargenConfig);
                            return;
                        }
                        
                        // Makes Charge a fresh item marked NewItem and fills it from the form, so
                        // a number with no stored match becomes a new batch carrying the entered
                        // external number and date.
                        if (Charge == null || !Charge.NewItem)
                            Charge = new ChargeBestandItem() { NewItem = true };
                        Form2Charge();

                        //Exist Charge?
                        ChargeBestandItem charge = null;
                        // Numbers starting with "<" are the automatic placeholders from
                        // CalculateChargenummer and are not looked up; the lookup uses Parent's
                        // storage place, article number and variant.
                        if (!Chargenummer.StartsWith("<"))
                            charge = await srv.Get(Parent.PlatzId, Parent.ArtikelItem.Artikelnummer,
                                Parent.ArtikelVariantItem.AuspraegungID, Chargenummer);

                        
                        // Without a stored match the new item prepared above is kept; a found item
                        // replaces it, and Charge2Form then locks its external number and date
                        // because it is not NewItem.
                        if (charge == null)
                        {
                            //new   
                            charge = Charge != null && Charge.NewItem ? Charge : new ChargeBestandItem()
                            {
                                Charge = Chargenummer,
                                ChargeExtern = null,
                                Verfallsdatum = null,
                                NewItem = true
                            };
                        }
                        
                        Charge2Form(charge);
                        Charge = charge;
                        SetFocus?.Invoke(ChargenConfig);
                    }
                    catch (Exception ex)
                    {
                        // Errors from the builder, the lookup or the form copy are shown to the
                        // user instead of escaping the command.
                        ShowError(ex.Message);
                    }
                });

                // Submitting the external number or the date needs no processing; both only pass
                // focus on.
                SubmitChargeExternCommand = new Command(() => { SetFocus?.Invoke(ChargenConfig); });
                SubmitMhdCommand = new Command(() => { SetFocus?.Invoke(ChargenConfig); });

                UnfocusedMengeCommand = new AsyncCommand(async () =>
                {
                    try
                    {
                        // Copy of the current culture with an empty group separator, used only to
                        // reformat the shown quantity further down.
                        var ci = (CultureInfo) CultureInfo.CurrentCulture.Clone();
                        ci.NumberFormat.NumberGroupSeparator = "";

                        // The current text first goes through GetWaageInput; its
                        // WaageCommandParserException is caught separately below.
                        MengeShown = await GetWaageInput(_mengeShown);

                        if (string.IsNullOrEmpty(_mengeShown))
                            return;

                        //menge = 25,5  mengeTmp = 25.5 Komma und Tausendertrenner laut Culture
                        var mengeTmp = await FormatMengeCurrentCulture(_mengeShown);
                        // Text that cannot be parsed leaves Menge and MengeShown as they are and
                        // shows no error.
                        if (!decimal.TryParse(mengeTmp, NumberStyles.Number, CultureInfo.CurrentCulture, out var menge))
                        {
                            return;
                        }

                        // An unchanged value returns early, so the text is not reformatted and the
                        // builder is not asked again.
                        if (Menge == menge)
                        {
                            return;
                        }

                        // Menge is stored before the builder validates it, and the builder
                        // receives it as text in the current culture's format.
                        Menge = menge;

                        //mengeShown - Dezimal/Tausender cultureIndependent
                        MengeShown = menge.ToString($"N{Parent.ArtikelItem.DezimalstellenBasis}", ci);

                        //OnChange Menge calculate RestMenge
                        if (!await _mdeBuilder.ValidateEvent(BelegartenSubmitEvents.SubmitChargenMenge, Menge?.ToString(),
                            _mdePos))
                        {
                            return;
                        }
                    }
                    catch (WaageCommandParserException wex)
                    {
                        ShowError(wex.Message);
                    }
                    catch (Exception ex)
                    {
                        ShowError(ex.Message);
                    }

                });

                SubmitMengeCommand = new AsyncCommand(async () =>
                {
                    try
                    {
                        // Blank text ends the command, so neither quantity processing nor submit
                        // happens.
                        if (string.IsNullOrWhiteSpace(_mengeShown))
                            return;

                        // The builder may replace the quantity; its IstMenge is written to the
                        // backing field without notification, and ParseMengeAsync then parses and
                        // reformats that text through UnfocusedMengeCommand.
                        var response =
                            await _mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.UserInputChargeMenge,
                                _mengeShown, _mdePos);

                        //Menge wurde im RVB manipuliert
                        if (response?.IstMenge != null)
                            _mengeShown = response.IstMenge.ToString();

                        //Menge realer wert "25.2"
                        await ParseMengeAsync();

                        // Only a positive parsed quantity submits the form, and a null Menge
                        // compares as false; SubmitCommand is started without being awaited and
                        // parses the quantity once more.
                        if (Menge > 0)
                            SubmitCommand.Execute(null);
                    }
                    catch (Exception ex)
                    {
                        ShowError(ex.Message);
                    }
                });

                SubmitCommand = new AsyncCommand(async () =>
                {
                    // The IsBusy guard drops a second submit while one is running; the finally
                    // block resets it, including when FormValid fails.
                    if (IsBusy)
                        return;

                    IsBusy = true;

                    try
                    {
                        // Parsing first keeps Menge in line with the shown text before validation
                        // and before Form2Charge copies it.
                        await ParseMengeAsync();

                        if (!FormValid())
                            return;

                        Form2Charge();

                        // Analyses are requested for the batch number only; the result is copied
                        // into a list for the new item, or stays null when none comes back.
                        var analysen = await new ChargenAnalysenHelper().RequestChargenAnalysen(Navigation, _mdeBuilder,
                            _mdePos, new MdeBelegPositionReferenzCh() {Charge = Charge.Charge}, true);

                        // The parent receives a list-item view model that shares this Charge
                        // instance and carries the quantity in both forms and the date.
                        Parent.AddNewCarge(new ChargeBestandItemViewModel(Parent, _mdeBuilder, _mdePos, Navigation)
                        {
                            Charge = Charge,
                            Menge = Menge,
                            MengeShown = MengeShown,
                            Verfallsdatum = Verfallsdatum,
                            ShowListItem = true,
                            ShowDetailItem = false,
                            Analysen = analysen?.ToList(),
                        });

                        // The parent's ChargeFilter and UserInput are cleared before this page is
                        // popped.
                        Parent.ChargeFilter = null;
                        Parent.UserInput = null;

                        await Navigation.PopAsync();

                        // Only after the page is popped does the completion source get its null
                        // result.
                        _taskCompletionSource.SetResult(null);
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
            }


            /// <summary>
            /// Resets the batch, external, quantity and best-before error flags before
            /// validating the form.
            /// </summary>
            private bool FormValid()
            {
                // Every check runs even after one fails, so all faulty fields are flagged
                // together; only the flags are reset, not the message texts.
                var valid = true;
                ChargeHasError = false;
                ChargeExternHasError = false;
                MengeHasError = false;
                MhdHasError = false;


                if (string.IsNullOrEmpty(Chargenummer))
                {
                    ChargeHasError = true;
                    ChargeError = AppResources.ErrorValueNotNull;
                    valid = false;
                }

                // The external number is demanded only when the article requires it and the batch
                // is new or unset; stored batches pass without one.
                if (ChargenConfig.ChargenummerExternRequired && String.IsNullOrEmpty(ChargenummerExtern) &&
                    (Charge == null || Charge.NewItem))
                {
                    ChargeExternHasError = true;
                    ChargeExternErrorMessage = AppResources.ErrorValueNotNull;
                    valid = false;
                }

                // A missing date is an error only when the date field is editable and RVB data is
                // present; without RVB this check is skipped even though FromArtikel then sets
                // MhdRequired.
                if (!ChargeMHDReadonly &&  Verfallsdatum == null && DatabaseState.HasRvb)
                {
                    MhdHasError = true;
                    MhdErrorMessage = AppResources.ErrorValueNotNull;
                    valid = false;
                }

                return valid;
            }

            private void Charge2Form(ChargeBestandItem charge)
            {
                // Null or a NewItem gets the "new batch" caption, a stored batch the plain capture
                // caption.
                Title = charge == null || charge.NewItem ? AppResources.CaptionChargeErfassenNeu : AppResources.CaptionChargeErfassen;

                Charge = charge;
                Chargenummer = charge?.Charge;
                ChargenummerExtern = charge?.ChargeExtern;
                Verfallsdatum = charge?.Verfallsdatum;
                
                // The caption appends the article's base unit in parentheses, e.g. CaptionMenge
                // followed by " (kg)" for a base unit of kg.
                MengeBezeichnung = AppResources.CaptionMenge + " (" + Parent.ArtikelItem.Basismengeneinheit + ")";
                // With null only the fields are cleared; the read-only flags and ErstelltDatum
                // keep their earlier values.
                if (charge == null)
                    return;
                
                // The date is editable only for a new batch whose article keeps a best-before
                // date; the external number only for a new batch, and never without RVB.
                ChargeMHDReadonly = !charge.NewItem || !this.ChargenConfig.MhdRequired;
                ChargeExternReadonly = !charge.NewItem ;
                ErstelltDatum = charge.ErstelltDatum;

                if (DatabaseState.HasRvb == false)
                {
                    ChargeExternReadonly = true;
                }
            }


            private void Form2Charge()
            {
                if (Charge == null)
                    Charge = new ChargeBestandItem();

                Charge.Charge = Chargenummer;
                Charge.ChargeExtern = ChargenummerExtern;
                Charge.Verfallsdatum = Verfallsdatum;

                Charge.Menge = Menge;

                Charge.ErstelltDatum = ErstelltDatum.HasValue ? ErstelltDatum : DateTime.Today; //Wenn War auf neue Charge ändert ... immer heute
            }


            private async Task ParseMengeAsync()
            {
                // Awaiting the AsyncCommand makes parsing finish before the caller reads Menge;
                // any other ICommand is only executed, not awaited.
                if (UnfocusedMengeCommand is AsyncCommand parseMenge)
                    await parseMenge.ExecuteAsync();
                else
                    UnfocusedMengeCommand?.Execute(null);
            }


            /// <summary>
            /// Returns true when the page may close: the shown quantity matches Menge, or the user
            /// confirms discarding the change.
            /// </summary>
            public virtual async Task<bool> Cancel()
            {
                var res = true;
                // Unparseable text yields 0, so it counts as unchanged when Menge is null or zero;
                // text "30" against a Menge of 25.5 differs and opens the dialog.
                decimal.TryParse(MengeShown, NumberStyles.Number, CultureInfo.CurrentCulture, out var mengeShown);

                if (mengeShown != Menge.GetValueOrDefault())
                {
                    var ci = (CultureInfo) CultureInfo.CurrentCulture.Clone();
                    ci.NumberFormat.NumberGroupSeparator = "";

                    res = await new DialogService().ShowConfirmationDialogAsync(AppResources.CaptionChangesNotSaved +
                                                            "\n" + AppResources.ConfirmationContinue);

                    // On confirmation the text is restored from Menge in the same format
                    // UnfocusedMengeCommand uses, or set to null when no quantity was parsed.
                    if (res)
                        MengeShown = Menge?.ToString($"N{Parent.ArtikelItem.DezimalstellenBasis}", ci);
                }


                return res;
            }
        }
}
