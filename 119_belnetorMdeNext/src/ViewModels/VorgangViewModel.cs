/*
 * Backs a page on which the user chooses a VorgangItem. The text the user enters is held in
 * VorgangCaption. SetCommand and SelectCommand first pass that text through the builder's
 * user-input event and then run a lookup through AbfVorgangDataProvider. The found item goes into
 * VorgangItem, whose setter refreshes every derived display property and rewrites VorgangCaption.
 * ApplyCommand confirms the choice: it repeats the lookup when the entry no longer matches the
 * item, validates account and Vorgang through the builder's submit events, then pops the page and
 * completes _taskCompletionSource with the item. When IstEmpfaengerAutoBestaetigenBool is set, a
 * successful lookup runs ApplyCommand automatically.
 */
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using belnetor.Mde.Next.Data;
using static belnetor.Mde.Next.Services.BelegartenUserInputEvents;
using static belnetor.Mde.Next.Services.BelegartenSubmitEvents;

namespace belnetor.Mde.Next.ViewModels
{
    public class VorgangViewModel : MdeBaseViewModel
    {
        #region Properties

        private VorgangItem _vorgang;

        /// <summary>
        /// Set once the choice has been confirmed and never reset, so later ApplyCommand runs
        /// return before popping the page and setting the result a second time.
        /// </summary>
        private bool _bestaetigt;

        /// <summary>
        /// Assigned only by the parameterised constructor; the parameterless one leaves it null. Of
        /// the members that use it, only CaptionKto and InputCaption check for a null builder.
        /// </summary>
        public readonly Builders.MdeBelegBuilderBase MdeBuilder;

        public IAsyncCommand SelectCommand { get; set; }

        public IAsyncCommand SetCommand { get; set; }

        public IAsyncCommand ApplyCommand { get; set; }

        public IAsyncCommand ShowMdeBelegKopfInfoCommand { get; set; }

        /// <summary>
        /// "vk" for VK document types and "ek" otherwise. SetCommand appends "vorgang" (giving
        /// "ekvorgang", for example), and ShowError compares this value with "ek".
        /// </summary>
        public string AbfBereich
        {
            get
            {
                return MdeBuilder.MdeBelegart.IstVKBelegBool ? "vk" : "ek";
            }
        }

        /// <summary>
        /// The setter raises change notifications for every property derived from the item, because
        /// those getters read VorgangItem directly and hold no state of their own.
        /// </summary>
        public VorgangItem VorgangItem
        {
            get
            {
                return _vorgang;
            }
            set
            {
                _vorgang = value;

                OnPropertyChanged("VorgangItem");

                OnPropertyChanged("Kto");
                OnPropertyChanged("KtoMatchcode");
                OnPropertyChanged("KtoVisible");

                OnPropertyChanged("VorgangId");
                OnPropertyChanged("VorgangVisible");
                OnPropertyChanged("VorgangMatchcode");
                OnPropertyChanged("VorgangMatchcodeVisible");
                OnPropertyChanged("VorgangErfuellt");
                OnPropertyChanged("VorgangErfuelltVisible");
                OnPropertyChanged("Projektnummer");
                OnPropertyChanged("ProjektnummerVisible");

                OnPropertyChanged("MdeBelegKopfInfoVisible");

                if (_vorgang == null)
                {
                    VorgangCaption = null;
                }
                else
                {
                    // VorID 4711 gives "4711", while VorID 0 falls back to Empfaenger.
                    // ApplyCommand rebuilds the same string to detect edits.
                    VorgangCaption = _vorgang.VorID > 0 ? _vorgang.VorID.ToString() : _vorgang.Empfaenger;
                }
            }
        }

        /// <summary>
        /// Returns null both without an item and for VorID 0, so a zero id is never displayed.
        /// VorgangVisible and VorgangErfuellt both depend on this value.
        /// </summary>
        public string VorgangId
        {
            get
            {
                if (VorgangItem == null)
                    return null;
                else
                {
                    if (VorgangItem.VorID == 0)
                        return null;
                    else
                        return VorgangItem.VorID.ToString();
                }
            }
        }

        /// <summary>
        /// The suffix appears only when a non-zero id exists and GGErfuellt is true.
        /// </summary>
        public string VorgangErfuellt
        {
            get
            {
                if (string.IsNullOrWhiteSpace(VorgangId))
                    return null;
                else
                {
                    if (!VorgangItem.GGErfuellt)
                        return null;
                    else
                        return " (" + Resources.AppResources.KennzeichenVorgangErfuellt + ")";
                }
            }
        }

        public string VorgangMatchcode
        {
            get
            {
                return VorgangItem?.Matchcode;
            }
        }

        public string Kto
        {
            get
            {
                return VorgangItem?.Empfaenger;
            }
        }

        public string KtoMatchcode
        {
            get
            {
                return VorgangItem?.KtoMatchcode;
            }
        }


        /// <summary>
        /// This and the other Visible flags are true exactly when their text is not null, empty or
        /// whitespace.
        /// </summary>
        public bool VorgangVisible
        {
            get
            {
                return !string.IsNullOrWhiteSpace(VorgangId);
            }
        }

        public bool VorgangMatchcodeVisible
        {
            get
            {
                return !string.IsNullOrWhiteSpace(VorgangMatchcode);
            }
        }

        public bool VorgangErfuelltVisible
        {
            get
            {
                return !string.IsNullOrWhiteSpace(VorgangErfuellt);
            }
        }

        public bool KtoVisible
        {
            get
            {
                return !string.IsNullOrWhiteSpace(Kto);
            }
        }

        public string Projektnummer
        {
            get
            {
                return VorgangItem?.Projektnummer;
            }
        }

        public bool ProjektnummerVisible
        {
            get
            {
                return !string.IsNullOrWhiteSpace(Projektnummer);
            }
        }

        private readonly bool _mdeBelegKopfInfoVisible;
        public bool MdeBelegKopfInfoVisible
        {
            get
            {
                return _mdeBelegKopfInfoVisible;
            }
        }

        /// <summary>
        /// Lieferant caption for IstVersandVKBool document types, Empfaenger caption otherwise.
        /// </summary>
        public string CaptionKto
        {
            get
            {
                if (MdeBuilder?.MdeBelegart == null)
                    return null;

                return MdeBuilder.MdeBelegart.IstVersandVKBool ? Resources.AppResources.CaptionLieferant : Resources.AppResources.CaptionEmpfaenger;
            }
        }

        private string _vorgangCaption;
        /// <summary>
        /// Holds both what the user typed and the caption derived from a found item. Its setter
        /// only notifies and does not trigger a lookup.
        /// </summary>
        public string VorgangCaption
        {
            get
            {
                return _vorgangCaption;
            }
            set
            {
                _vorgangCaption = value;
                OnPropertyChanged("VorgangCaption");
            }
        }

        /// <summary>
        /// Defaults to the EK or VK selection caption; a non-blank LabelCaptionSearchField
        /// overrides it with that field's translation.
        /// </summary>
        public string InputCaption
        {
            get
            {
                if (MdeBuilder == null)
                    return null;

                if (MdeBuilder.MdeBelegart == null)
                    return null;

                string returnValue = MdeBuilder.MdeBelegart.IstEKBelegBool ? Resources.AppResources.CaptionSelectVorgangEK : Resources.AppResources.CaptionSelectVorgangVK;
                if (!string.IsNullOrWhiteSpace(MdeBuilder.MdeBelegart.LabelCaptionSearchField))
                    returnValue = SettingsService.GetTranslation(MdeBuilder.MdeBelegart.LabelCaptionSearchField);

                return returnValue;
            }
        }

        /// <summary>
        /// With a null builder InputCaption is null, so the result is just a space followed by
        /// CaptionSelect.
        /// </summary>
        public string InputCaptionSelect
        {
            get
            {
                return InputCaption + " " + Resources.AppResources.CaptionSelect;
            }
        }

        #endregion

        #region Construction

        /// <summary>
        /// Leaves MdeBuilder, Navigation and all commands unset.
        /// </summary>
        public VorgangViewModel()
        {

        }

        public VorgangViewModel(INavigation navigation, belnetor.Mde.Next.Builders.MdeBelegBuilderBase builder, bool showVorgangMemo)
        {
            Navigation = navigation;
            MdeBuilder = builder;
            // The only place this flag is set, so MdeBelegKopfInfoVisible never changes
            // afterwards.
            _mdeBelegKopfInfoVisible = showVorgangMemo;

            // Searches with the current entry text in the default area, or in the area the
            // user-input event returns. Unlike SetCommand, an empty lookup result leaves the
            // current item as it is without an error message.
            SelectCommand = new AsyncCommand(async () =>
            {
                try
                {
                    string bereich = AbfBereich;
                    belnetor.Mde.Next.Data.MdeBelegartenEventRequest response = await MdeBuilder.ProcessUserInputEvent(UserInputKto, VorgangCaption);
                    if (response != null && !string.IsNullOrWhiteSpace(response.Bereich))
                        bereich = response.Bereich;

                    var serv = new DataProviders.AbfVorgangDataProvider(Navigation);

                    serv.Title2 = !string.IsNullOrWhiteSpace(Subtitle) ? Subtitle : SettingsService.GetTranslation(MdeBuilder.MdeBelegart.Bezeichnung);

                    var res = await serv.LookupAsync(bereich, 0, 0, VorgangCaption, false, SettingsService.GetTranslation(MdeBuilder.MdeBelegart.LabelCaptionSearchField));
                    if (res == null)
                        return;

                    // The `as` cast yields null for a result of another type, which clears the
                    // selection.
                    VorgangItem = res as VorgangItem;
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
                finally
                {
                    // Focus is reset even after an error or an empty lookup.
                    SetFocus?.Invoke(null);
                }

                // Reached after a successful lookup or a caught exception, but not after the early
                // return for a null result. It does nothing while VorgangItem is null.
                await EmpfaengerAutoBestaetigen();
            });

            SetCommand = new AsyncCommand(async () =>
            {
                try
                {
                    string bereich = AbfBereich + "vorgang";
                    belnetor.Mde.Next.Data.MdeBelegartenEventRequest response = await MdeBuilder.ProcessUserInputEvent(UserInputKto, VorgangCaption);
                    // A non-blank Empfaenger from the event replaces the entry text and drops the
                    // current item, forcing a fresh lookup below.
                    if (response != null && !string.IsNullOrWhiteSpace(response.Empfaenger))
                    {
                        VorgangItem = null;
                        VorgangCaption = response.Empfaenger;
                    }
                    if (response != null && !string.IsNullOrWhiteSpace(response.Bereich))
                        bereich = response.Bereich;

                    // When an item is still selected there is nothing to look up, so confirmation
                    // is handed to ApplyCommand. ApplyCommand calls back into SetCommand only
                    // while the item is null, so the two commands cannot keep calling each other.
                    if (VorgangItem != null)
                    {
                        if (ApplyCommand != null)
                            await ApplyCommand.ExecuteAsync();
                        return;
                    }

                    var serv = new DataProviders.AbfVorgangDataProvider(Navigation);

                    serv.Title2 = !string.IsNullOrWhiteSpace(Subtitle) ? Subtitle : SettingsService.GetTranslation(MdeBuilder.MdeBelegart.Bezeichnung);

                    var res = await serv.LookupAsync(bereich, 0, 0, VorgangCaption, false, SettingsService.GetTranslation(MdeBuilder.MdeBelegart.LabelCaptionSearchField));
                    // An empty lookup reports "not found" when text was entered, or asks for input
                    // when it was blank.
                    if (res == null)
                    {
                        ShowError();
                        return;
                    }

                    VorgangItem = res as VorgangItem;
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
                finally
                {
                    SetFocus?.Invoke(null);
                }

                await EmpfaengerAutoBestaetigen();
            });

            ApplyCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // Rebuilds the caption the current item would produce. Example: the item has
                    // VorID 4711 but the entry now reads "4712", so the item is cleared and looked
                    // up again. With no item both sides may be null, which leads to the SetCommand
                    // call in the else branch.
                    string viewmodelVorgang = VorgangItem?.VorID > 0 ? VorgangItem?.VorID.ToString() : VorgangItem?.Empfaenger;
                    string entryVorgang = VorgangCaption;

                    if (entryVorgang != viewmodelVorgang)
                    {
                        VorgangItem = null;
                        VorgangCaption = entryVorgang;

                        await SetCommand.ExecuteAsync();
                    }
                    else
                    {
                        if (VorgangItem == null)
                        {
                            await SetCommand.ExecuteAsync();
                        }
                        else
                        {
                            // A ValidateEvent result passes only when it is a bool true; null or a
                            // non-bool value blocks like false. The account is checked before the
                            // Vorgang id.
                            if (!((await MdeBuilder.ValidateEvent(SubmitKto, VorgangItem.Empfaenger)) as bool? ?? false))
                            {
                                SetFocus?.Invoke(null);
                                return;
                            }
                            if (!((await MdeBuilder.ValidateEvent(SubmitVorgang, VorgangItem.VorID.ToString())) as bool? ?? false))
                            {
                                SetFocus?.Invoke(null);
                                return;
                            }

                            if (_bestaetigt)
                                return;
                            _bestaetigt = true;

                            // The result is set only after the page has been popped.
                            await Navigation.PopAsync();
                            _taskCompletionSource.SetResult(VorgangItem);
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            ShowMdeBelegKopfInfoCommand = new AsyncCommand(async () =>
            {
                try
                {
                    await ShowMdeBelegKopfInfo();
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
        }

        #endregion

        #region Methods

        /// <summary>
        /// Returns true only when it ran ApplyCommand. It returns false when the setting is off,
        /// when there is no item, or after an exception, which is shown in an alert instead of
        /// through ShowError.
        /// </summary>
        private async Task<bool> EmpfaengerAutoBestaetigen()
        {
            try
            {
                if (!MdeBuilder.MdeBelegart.IstEmpfaengerAutoBestaetigenBool)
                    return false;

                if (VorgangItem == null)
                    return false;

                if (ApplyCommand != null)
                    await ApplyCommand.ExecuteAsync();
                    
                return true;
            }
            catch (Exception ex)
            {
                await Xamarin.Forms.Application.Current.MainPage.DisplayAlert("Fehler", ex.Message, "OK");
                return false;
            }
        }

        /// <summary>
        /// Builds the lookup failure text from the search caption, followed by NotFound when text
        /// was entered or Input when it was blank, and ends with a period.
        /// </summary>
        private void ShowError()
        {
            string errorText = AbfBereich == "ek" ? Resources.AppResources.CaptionSelectVorgangEK : Resources.AppResources.CaptionSelectVorgangVK;
            if (!string.IsNullOrWhiteSpace(MdeBuilder.MdeBelegart.LabelCaptionSearchField))
                errorText = SettingsService.GetTranslation(MdeBuilder.MdeBelegart.LabelCaptionSearchField);

            ShowError(errorText + " " + (!string.IsNullOrWhiteSpace(VorgangCaption) ? Resources.AppResources.NotFound : Resources.AppResources.Input) + ".");
        }

        /// <summary>
        /// Does nothing without a selected item. The page title joins Empfaenger with Matchcode, or
        /// KtoMatchcode when Matchcode is blank, and drops blank parts so no stray separator
        /// appears.
        /// </summary>
        private async Task ShowMdeBelegKopfInfo()
        {
            if (VorgangItem == null)
                return;

            var title2 = string.Join(Resources.AppResources.TrennzeichenPunkt, new List<string>()
                {
                    VorgangItem.Empfaenger,
                    !string.IsNullOrWhiteSpace(VorgangItem.Matchcode) ? VorgangItem.Matchcode : VorgangItem.KtoMatchcode
                }.Where(a => !string.IsNullOrWhiteSpace(a)).ToArray());

            var mdeBeleg = new belnetor.Mde.Next.Data.MdeBeleg()
            {
                Belegart = MdeBuilder.MdeBelegart.StandardBelegartBezeichnung,
                A1Anrede = VorgangItem.A1Anrede,
                A1Name1 = VorgangItem.A1Name1,
                A1Name2 = VorgangItem.A1Name2,
                A1Zusatz = VorgangItem.A1Zusatz,
                A1Strasse = VorgangItem.A1Strasse,
                A1PLZ = VorgangItem.A1PLZ,
                A1Ort = VorgangItem.A1Ort,
                A1Land = VorgangItem.A1Land,
                Versandart = VorgangItem.Versandart,
                Lieferbedingung = VorgangItem.Lieferbedingung,
                Projektnummer = VorgangItem.Projektnummer
            };

            // The page shows the header object built above; the memo comes from the builder's
            // current document.
            var page = new Views.BelegKopfInfoPage(MdeBuilder, Resources.AppResources.CaptionUserFields, title2)
            {
                MdeBeleg = mdeBeleg,
                Sollbeleg = MdeBuilder.SollBeleg,
                Memo = MdeBuilder.MdeBeleg.Memo
            };

            // User fields are initialised before the page is pushed, so they are ready when it is
            // shown.
            await page.InitUserFieldsMdeBeleg();
            await Navigation.PushAsync(page);
        }

        #endregion
    }
}
