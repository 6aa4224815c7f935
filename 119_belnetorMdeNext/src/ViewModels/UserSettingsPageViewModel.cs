/*
 * Backs the per-user settings page for SettingsService.MdeUser: language, hand mode, a card number
 * read over NFC and an optional save. The constructor picks the starting language and hand mode
 * and starts NFC listening on Android. Both pickers open a list page and write the choice into
 * MdeUser, and a language choice also applies the culture through SettingsService.SetCultutreInfo.
 * SaveCommand stores MdeUser only when SaveSettings is set, stops NFC, then closes the page and
 * completes the waiting task, the last two only once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Tools;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Plugin.NFC;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>
    /// One selectable language; Code is compared with MdeUser.Sprache or LastLanguage to find the
    /// current entry.
    /// </summary>
    public class Language
    {
        public string Name { get; set; }
        public string Code { get; set; }
    }

    /// <summary>
    /// One selectable hand mode; Code 0 is right and 1 is left, compared with MdeUser.Handmodus.
    /// </summary>
    public class HandMode
    {
        public string Name { get; set; }
        public short Code { get; set; }
    }

    public class UserSettingsPageViewModel : MdeBaseViewModel
    {
        public ICommand SaveCommand { get; }
        public IAsyncCommand GetLanguageCommand { get; }
        public IAsyncCommand GetHandModeCommand { get; }
        /// <summary>
        /// Passed to SetCultutreInfo on each language change; it may be null.
        /// </summary>
        internal Action _cultureChangedCallback;

        /// <summary>
        /// Always reports 1; the setter discards its value and only raises the notification.
        /// </summary>
        public decimal Progress
        {
            get
            {
                return (decimal)1;
            }
            set
            {
                OnPropertyChanged("Progress");
            }
        }

        private bool _saveSettings;
        /// <summary>
        /// Guards SaveUserData so that PopAsync and SetResult run once even when save is tapped
        /// again.
        /// </summary>
        private bool _saved;
        public bool SaveSettings
        {
            get
            { return _saveSettings; }
            set
            {
                _saveSettings = value;
                OnPropertyChanged("SaveSettings");
                OnPropertyChanged("SaveCaption");
            }
        }

        /// <summary>
        /// Any non-zero Handmodus, such as 1 for left, aligns to the start; a missing user or 0
        /// aligns to the end. The setter only re-raises the property.
        /// </summary>
        public LayoutOptions MdeUserHandMode
        {
            get
            {
                return (SettingsService.MdeUser != null && SettingsService.MdeUser.Handmodus != (short)0)
                    ? LayoutOptions.StartAndExpand
                    : LayoutOptions.EndAndExpand;
            }
            set
            {
                OnPropertyChanged("MdeUserHandMode");
            }
        }

        /// <summary>
        /// With no MdeUser the getter yields null and the setter drops the value but still
        /// notifies.
        /// </summary>
        public string Kartennummer
        {
            get
            {
                return SettingsService.MdeUser?.Kartennummer;
            }
            set
            {
                if (SettingsService.MdeUser is not null) SettingsService.MdeUser.Kartennummer = value;
                OnPropertyChanged("Kartennummer");
            }
        }

        /// <summary>
        /// Builds the distinct, lower-cased, non-blank NDEF messages and appends the serial number
        /// last, then takes the first entry. Records "ABC", "abc", "" and serial "04A1" give
        /// ["abc", "04a1"], so Kartennummer becomes "abc"; a tag without messages yields its serial
        /// number.
        /// </summary>
        private void OnNFCMessageReceived(ITagInfo tagInfo)
        {
            if (tagInfo is null) return;

            var ndefRecords = tagInfo.Records is not null
                ? tagInfo.Records.Where(a => !string.IsNullOrWhiteSpace(a.Message)).Select(a => a.Message.ToLower()).Distinct().ToList()
                : new List<string>();
            ndefRecords.Add(tagInfo.SerialNumber.ToLower());

            if (!ndefRecords.Any()) return;

            Kartennummer = ndefRecords.FirstOrDefault();
            OnPropertyChanged("Kartennummer");
        }

        /// <summary>
        /// Works only on Android with NFC support; Legacy is set to false before the support check.
        /// The switch runs on the main thread, and any exception from starting or stopping is
        /// swallowed.
        /// </summary>
        public void SwitchNFC(bool on)
        {
            if (Device.RuntimePlatform != "Android") return;

            CrossNFC.Legacy = false;
            if (!CrossNFC.IsSupported) return;

            Device.BeginInvokeOnMainThread(() =>
            {
                if (on)
                {
                    try
                    {
                        // Each call with true adds another handler; each call with false removes
                        // one.
                        CrossNFC.Current.OnMessageReceived += OnNFCMessageReceived;
                        CrossNFC.Current.StartListening();
                    }
                    catch (Exception)
                    {
                    }
                }
                else
                {
                    try
                    {
                        CrossNFC.Current.OnMessageReceived -= OnNFCMessageReceived;
                        CrossNFC.Current.StopListening();
                    }
                    catch (Exception)
                    {
                    }
                }
            });
        }

        private async Task SaveUserData()
        {
            try
            {
                // Without SaveSettings the edits to MdeUser are kept in memory only, and the
                // caption shows confirm instead of save.
                if (SaveSettings)
                    await new MdeUserDataProvider(Navigation).Save(SettingsService.MdeUser);

                SwitchNFC(false);
                // NFC is stopped and the user saved again on every tap, but only the first tap
                // closes the page and completes the task.
                if (_saved) return;
                _saved = true;
                await Navigation.PopAsync();
                _taskCompletionSource.SetResult(true);
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// A cancelled list leaves everything unchanged. A choice writes its Code into
        /// MdeUser.Sprache when a user exists and applies the culture. The hand mode is then
        /// re-selected from a freshly built list whose names come from AppResources, and the
        /// captions are raised so they are read again.
        /// </summary>
        private async Task GetAvailableLanguages()
        {
            try
            {
                DataTemplate template = Application.Current.Resources["Language"] as DataTemplate;
                Language lang = await Navigation.NavigateToList<Language>(AppResources.Language, template, SupportedLanguages);
                if (lang is not null)
                {
                    SelectedLanguage = lang;
                    string language = SelectedLanguage.Code;
                    if (SettingsService.MdeUser is not null) SettingsService.MdeUser.Sprache = language;
                    SettingsService.SetCultutreInfo(language, HttpRequestProvider, _cultureChangedCallback);
                    InitHandModeSelected();

                    OnPropertyChanged("SelectedLanguage");
                    OnPropertyChanged("SettingsCaption");
                    OnPropertyChanged("SaveCaption");
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Writes the chosen Code into MdeUser.Handmodus; with no MdeUser this throws, and the
        /// exception ends in ShowError.
        /// </summary>
        private async Task GetAvailableHandModes()
        {
            try
            {
                DataTemplate template = Application.Current.Resources["HandMode"] as DataTemplate;
                HandMode hMode = await Navigation.NavigateToList<HandMode>(AppResources.HandMode, template, SupportedHandmode);
                if (hMode is not null)
                {
                    SelectedHandMode = hMode;
                    SettingsService.MdeUser.Handmodus = SelectedHandMode.Code;
                    OnPropertyChanged("SelectedHandMode");
                    OnPropertyChanged("MdeUserHandMode");
                }
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Matches Handmodus against the codes and falls back to Code 0 (right). Handmodus 1 gives
        /// left, while 5 or a missing user gives right.
        /// </summary>
        private void InitHandModeSelected()
        {
            HandMode hMode = SupportedHandmode.Find(a => a.Code == (int?)SettingsService.MdeUser?.Handmodus);
            if (hMode is null)
            {
                hMode = SupportedHandmode.First(a => a.Code == 0);
            }
            SelectedHandMode = hMode;
            OnPropertyChanged("SelectedHandMode");
        }

        public Language SelectedLanguage { get; set; }
        public HandMode SelectedHandMode { get; set; }

        /// <summary>
        /// Builds a new list on every read, so entries are found by Code and the instance in
        /// SelectedLanguage is never the same object as a later list's items.
        /// </summary>
        public List<Language> SupportedLanguages
        {
            get
            {
                List<Language> languages = new List<Language>
                {
                    // Arabisch
                    new Language { Name = "عربي"        , Code = "ar"    },
                    // Bulgarisch
                    new Language { Name = "Български"   , Code = "bg-BG" },
                    // Tschechisch
                    new Language { Name = "Češka"       , Code = "cs-CZ" },
                    // Englisch
                    new Language { Name = "English"     , Code = "en"    },
                    // Spanisch
                    new Language { Name = "Español"     , Code = "es-ES" },
                    // Französisch
                    new Language { Name = "Français"    , Code = "fr-FR" },
                    // Holländisch
                    new Language { Name = "Dutch"       , Code = "nl-NL" },
                    // Polnisch
                    new Language { Name = "Polski"      , Code = "pl"},
                    // Deutsch
                    new Language { Name = "Deutsch"     , Code = "de-DE" },
                    // Russisch
                    new Language { Name = "Русский"     , Code = "ru-RU" },
                    // Ukrainisch
                    new Language { Name = "Українська"  , Code = "uk-UA" },
                };

                return languages;
            }
        }

        /// <summary>
        /// Also rebuilt on each read, so the names reflect the AppResources texts at the moment of
        /// the call.
        /// </summary>
        public List<HandMode> SupportedHandmode
        {
            get
            {
                List<HandMode> handMode = new()
                {
                    new HandMode { Name = AppResources.HandModeRight, Code = 0},
                    new HandMode { Name = AppResources.HandModeLeft, Code = 1},
                };

                return handMode;
            }
        }

        public string SettingsCaption
        {
            get
            {
                return AppResources.Settings;
            }
            set
            {
                OnPropertyChanged("SettingsCaption");
            }
        }

        /// <summary>
        /// Depends on SaveSettings, whose setter raises this property.
        /// </summary>
        public string SaveCaption
        {
            get
            {
                return SaveSettings ? AppResources.CaptionSpeichern : AppResources.CaptionConfirm;
            }
            set
            {
                OnPropertyChanged("SaveCaption");
            }
        }

        public UserSettingsPageViewModel()
        {
            SaveCommand = new AsyncCommand(() => SaveUserData());
            GetLanguageCommand = new AsyncCommand(GetAvailableLanguages);
            GetHandModeCommand = new AsyncCommand(GetAvailableHandModes);

            // MdeUser.Sprache takes precedence over LastLanguage. "fr-FR" selects Français, while
            // an unknown code such as "fr" falls back to "de-DE", which is always in the list, so
            // First cannot fail.
            string language = SettingsService.LastLanguage;
            if (SettingsService.MdeUser is not null) language = SettingsService.MdeUser.Sprache;
            Language lang = SupportedLanguages.Find(a => a.Code == language);
            if (lang is null)
                lang = SupportedLanguages.First(a => a.Code == "de-DE");

            SelectedLanguage = lang;

            InitHandModeSelected();
            // Listening starts as soon as the view model is built; SaveUserData turns it off
            // again.
            SwitchNFC(true);
        }
    }
}
