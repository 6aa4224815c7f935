/*
 * Edits one batch time booking: start, end and duration times, and the total and good quantities,
 * all written into the batch's TemplateRueckmeldung. Start, End and Duration keep one another in
 * step through their setters. They use the template's DatumZeitEnde only as a scratch value for
 * working out the other side, then reset it to null, so the end is written for real only in
 * ToRueckmeldung. The quantity commands read raw input through GetWaageInput and
 * ScannerInputService, convert it to a decimal in the current culture and validate it. They then
 * push Menge and MengeGut toward each other so the good quantity does not stay above the total.
 * The end and duration commands validate the end time with MdeRueckmeldungEndDateValidator and
 * report problems through EndError.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Validators;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Plugin.NFC;
using System;
using System.Collections.Generic;
using System.Globalization;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class PpsZeitErfassungBatchViewModel : MdeBaseViewModel
    {
        public IAsyncCommand StartCommand { get; set; }
        public IAsyncCommand StopCommand { get; set; }
        public IAsyncCommand SubmitMengeCommand { get; set; }
        public IAsyncCommand SubmitMengeGutCommand { get; set; }
        public IAsyncCommand SubmitEndTimeCommand { get; set; }
        public IAsyncCommand SubmitDurationCommand { get; set; }
        public IAsyncCommand SubmitFaInputCommand { get; set; }
        public ValidationProcessor Validator { get; set; }

        public string Mitarbeiter
        {
            get => _mitarbeiter; set
            {
                _mitarbeiter = value;
                OnPropertyChanged(nameof(Mitarbeiter));
            }
        }
        public string Arbeitsgang { get => BatchRueckmeldung?.Arbeitsgang; set { OnPropertyChanged(nameof(Arbeitsgang)); } }
        public string Matchcode { get => BatchRueckmeldung?.ArbeitsgangItem?.Matchcode; set { OnPropertyChanged(nameof(Matchcode)); } }

        public short Dezimalstellen { get; set; }
        public MdeRueckmeldungBatchItem BatchRueckmeldung { get; set; }
        /// <summary>
        /// All time and quantity edits write into this template entry of the batch, and the result
        /// is null when no batch is set.
        /// </summary>
        public MdeRueckMeldungenItem MdeRueckmeldung
        {
            get => BatchRueckmeldung?.TemplateRueckmeldung;
        }

        TimeSpan? _start;
        public TimeSpan? Start
        {
            get
            {
                // On first read the start is taken lazily from the template's DatumZeitStart,
                // keeping only the time of day.
                if (!_start.HasValue && MdeRueckmeldung != null) _start = MdeRueckmeldung.DatumZeitStart.Value.TimeOfDay;
                return _start;
            }
            set
            {
                _start = value;
                // The new time is put on the date of the existing start, or on today if there is
                // none, so editing the time never moves the start to another day.
                DateTime datum = MdeRueckmeldung.DatumZeitStart != null ? MdeRueckmeldung.DatumZeitStart.Value.Date : DateTime.Today;
                MdeRueckmeldung.DatumZeitStart = datum + _start;

                // End is assigned to itself so that its setter works out Duration again against
                // the new start.
                TimeSpan? tmend = End;
                if (tmend != null) End = tmend;
                OnPropertyChanged(nameof(Start));
            }
        }

        bool _startReadonly;
        public bool StartReadonly
        {
            get => _startReadonly; 
            set
            {
                _startReadonly = value; 
                OnPropertyChanged(nameof(StartReadonly));
            }
        }
        string _startError;
        public string StartError
        {
            get => _startError; set
            {
                _startError = value;
                OnPropertyChanged(nameof(StartError));
                OnPropertyChanged(nameof(StartHasError));
            }
        }
        public bool StartHasError => !string.IsNullOrEmpty(StartError);

        TimeSpan? _end;
        public TimeSpan? End
        {
            get => _end;
            set
            {
                _end = value;
                // The end is set on the template for a moment, always on today's date, only to
                // read the resulting Duration. It is then reset to null, so the end stays unset on
                // the template until ToRueckmeldung.
                this.MdeRueckmeldung.DatumZeitEnde = DateTime.Now.Date + _end;
                // The backing field is written instead of the Duration property, because the
                // Duration setter would call SetDuration and work out End again.
                _duration = MdeRueckmeldung.Duration;
                this.MdeRueckmeldung.DatumZeitEnde = null;
                OnPropertyChanged(nameof(End));
                OnPropertyChanged(nameof(Duration));
            }
        }

        string _endTimeText;
        public string EndTimeText
        {
            get => _endTimeText; set
            {
                _endTimeText = value;
                OnPropertyChanged(nameof(EndTimeText));
            }
        }

        bool _endReadonly;
        public bool EndReadonly
        {
            get => _endReadonly;
            set
            {
                _endReadonly = value;
                OnPropertyChanged(nameof(EndReadonly));
            }
        }

        string _endError;
        public string EndError 
        {
            get => _endError;
            set 
            { 
                _endError = value;
                OnPropertyChanged(nameof(EndError));
                OnPropertyChanged(nameof(EndHasError));
            }
        }
        public bool EndHasError => !string.IsNullOrEmpty(EndError);

        bool _durationReadonly;
        public bool DurationReadonly
        {
            get => _durationReadonly; set
            {
                _durationReadonly = value;
                OnPropertyChanged(nameof(DurationReadonly));
            }
        }
        TimeSpan? _duration;
        public TimeSpan? Duration
        {
            get => _duration;
            set
            {
                _duration = value;
                // SetDuration is left to work out the end on the template, and the time of that
                // end is read back into _end. The template's end is then cleared again, as in the
                // End setter.
                this.MdeRueckmeldung.SetDuration(value);
                _end = MdeRueckmeldung.DatumZeitEnde?.TimeOfDay;
                this.MdeRueckmeldung.DatumZeitEnde = null;

                OnPropertyChanged(nameof(Duration));
                OnPropertyChanged(nameof(End));
            }
        }

        string _durationError;
        public string DurationError
        {
            get => _durationError; set
            {
                _durationError = value;
                OnPropertyChanged(nameof(DurationError));
                OnPropertyChanged(nameof(DurationHasError));
            }
        }
        public bool DurationHasError => !string.IsNullOrEmpty(DurationError);

        bool _mengeReadonly;
        public bool MengeReadonly { get => _mengeReadonly; set { _mengeReadonly = value; OnPropertyChanged(nameof(MengeReadonly)); } }

        decimal? _menge;
        public decimal? Menge
        {
            // Both the getter and setter round to Dezimalstellen with the default banker's
            // rounding of Math.Round, so with 2 decimals 1.005 becomes 1.00 and 1.015 becomes
            // 1.02.
            get => _menge.HasValue ? Math.Round(_menge.GetValueOrDefault(), Dezimalstellen) : _menge;
            set
            {
                _menge = value.HasValue ? Math.Round(value.GetValueOrDefault(), Dezimalstellen) : value;
                OnPropertyChanged(nameof(Menge));
            }
        }

        string _mengeShown;
        public string MengeShown { get => _mengeShown; set { _mengeShown = value; OnPropertyChanged(nameof(MengeShown)); } }

        public string MengeDescription { get => AppResources.CaptionMenge; set { OnPropertyChanged(nameof(MengeDescription)); } }
        string _mengeError;
        public string MengeError { get => _mengeError; set { _mengeError = value; OnPropertyChanged(nameof(MengeError)); OnPropertyChanged(nameof(MengeHasError)); } }
        public bool MengeHasError => !string.IsNullOrEmpty(MengeError);
        public bool MengeGutReadonly { get => _mengeGutReadonly; set { _mengeGutReadonly = value; OnPropertyChanged(nameof(MengeGutReadonly)); } }
        bool _mengeGutReadonly;

        decimal? _mengeGut;
        public decimal? MengeGut
        {
            get => _mengeGut.HasValue ? Math.Round(_mengeGut.GetValueOrDefault(), Dezimalstellen) : _mengeGut;
            set
            {
                _mengeGut = value.HasValue ? Math.Round(value.GetValueOrDefault(), Dezimalstellen) : value;
                OnPropertyChanged(nameof(MengeGut));
            }
        }

        string _mengeGutShown;
        public string MengeGutShown { get => _mengeGutShown; set { _mengeGutShown = value; OnPropertyChanged(nameof(MengeGutShown)); } }

        public string MengeGutDescription { get => "Gutmenge"; set { OnPropertyChanged(nameof(MengeGutDescription)); } }
        string _mengeGutError;
        public string MengeGutError { get => _mengeGutError; set { _mengeGutError = value; OnPropertyChanged(nameof(MengeGutError)); OnPropertyChanged(nameof(MengeGutHasError)); } }
        public bool MengeGutHasError => !string.IsNullOrEmpty(MengeGutError);

        private readonly short _zeiterfassungMode;
        private readonly MdeBelegartenItem _mdeBelegart;
        private string _mitarbeiter;

        /// <summary>
        /// When the mode value is 3, the two buttons swap roles: the start button selects FA
        /// documents and the end button stops. Any other value gives a start button and an end
        /// button that selects FA documents.
        /// </summary>
        public string StartCaption { get => _zeiterfassungMode == 3 ? AppResources.CaptionSelectFaBelege : AppResources.CaptionStart; }
        public string StartIcon { get => _zeiterfassungMode == 3 ? "" : "\uE1C4"; }
        public string EndCaption { get => _zeiterfassungMode == 3 ? AppResources.CaptionStop : AppResources.CaptionSelectFaBelege; }
        public string EndIcon { get => _zeiterfassungMode == 3 ? "\uEF71" : ""; }

        /// <summary>
        /// Chains to the parameterless constructor first, so the commands exist before the mode and
        /// document type are stored.
        /// </summary>
        public PpsZeitErfassungBatchViewModel(short zeiterfassungMode, MdeBelegartenItem mdeBelegart) : this()
        {
            _zeiterfassungMode = zeiterfassungMode;
            _mdeBelegart = mdeBelegart;
        }

        public PpsZeitErfassungBatchViewModel() : base()
        {
            SubmitMengeCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // Stops quietly on blank input or on text that does not parse as a decimal in
                    // the current culture, leaving both quantities as they were.
                    string mengeString = await GetWaageInput(MengeShown, 0);
                    if (string.IsNullOrWhiteSpace(mengeString)) return;
                    await ScannerInputService.Parse(ScanField.Menge, mengeString, _mdeBelegart);
                    mengeString = await FormatMengeCurrentCulture(mengeString);
                    if (!decimal.TryParse(mengeString, NumberStyles.Number, CultureInfo.CurrentCulture, out decimal menge)) return;
                    decimal? valMenge = menge;
                    Menge = valMenge;
                    MdeRueckmeldung.Menge = valMenge;
                    // A quantity that fails validation is set back to 0 on both the view model and
                    // the template before the quantities are brought into line.
                    if (!(await Validator.Validate(MdeRueckmeldung))) 
                    { 
                        MdeRueckmeldung.Menge = 0; 
                        Menge = 0; 
                    }

                    // Brings both quantities into line after a total is entered. With a total of
                    // 10 and a good quantity of 12, the good quantity is lowered to 10. With no
                    // good quantity yet, it is filled with the total, because comparisons with a
                    // null nullable give false but GetValueOrDefault gives 0. If a field is
                    // read-only, it is overwritten with the other value.
                    if ((Menge < MengeGut) || MengeGutReadonly || (MengeGut.GetValueOrDefault() == 0 && Menge > 0)) MengeGut = Menge;
                    if ((MengeGut < Menge) || MengeReadonly || (Menge.GetValueOrDefault() == 0 && MengeGut > 0)) Menge = MengeGut;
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

            SubmitMengeGutCommand = new AsyncCommand(async () =>
            {
                try
                {
                    string mengeString = await GetWaageInput(MengeGutShown, 0);
                    if (string.IsNullOrWhiteSpace(mengeString)) return;
                    await ScannerInputService.Parse(ScanField.Menge, mengeString, _mdeBelegart);
                    mengeString = await FormatMengeCurrentCulture(mengeString);
                    if (!decimal.TryParse(mengeString, NumberStyles.Number, CultureInfo.CurrentCulture, out decimal menge)) return;
                    decimal? valMenge = menge;
                    MengeGut = valMenge;
                    // The template gets Menge, not MengeGut, so validation here checks the current
                    // total against the template.
                    MdeRueckmeldung.Menge = Menge;

                    if (!(await Validator.Validate(MdeRueckmeldung)))
                    {
                        MdeRueckmeldung.Menge = 0;
                        MengeGut = 0;
                        return;
                    }
                    
                    // A good quantity above the total raises the total to match. For example, a
                    // good quantity of 10 with a total of 8 gives a total of 10.
                    if (MengeGut > Menge) Menge = MengeGut;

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

            SubmitEndTimeCommand = new AsyncCommand(async () =>
            {
                // Clearing the end also clears the duration, and no validation runs.
                if (End == null)
                {
                    Duration = null;
                    return;
                }
                // The end is placed on today's date and credited to the signed-in user before
                // validation, because the validator reads it from the template.
                MdeRueckmeldung.DatumZeitEnde = DateTime.Today + End;
                this.MdeRueckmeldung.MdeErfasserEnde = SettingsService.MdeUser.UserName;
                ValidationMessage msg = await new MdeRueckmeldungEndDateValidator().ValidateAsync(null, this.MdeRueckmeldung);
                switch (msg.Type)
                {
                    case ValidationMessageType.Error:
                        EndError = msg.Message;
                        break;
                    default:
                        EndError = null;
                        // Setting Duration goes through its setter, which works out End again from
                        // the template and clears the template's end once more.
                        this.Duration = this.MdeRueckmeldung.Duration;
                        break;
                }
            });

            SubmitDurationCommand = new AsyncCommand(async () =>
            {
                DurationError = null;
                EndError = null;

                if (Duration == null) return;
                // The order matters: SetDuration leaves an end on the template, End is set from
                // it, and SubmitEndTimeCommand then reads End to validate and work out Duration
                // again.
                MdeRueckmeldung.SetDuration(Duration);
                this.End = MdeRueckmeldung.DatumZeitEnde.Value.TimeOfDay;
                if (SubmitEndTimeCommand != null) await SubmitEndTimeCommand.ExecuteAsync();
            });

        }

        /// <summary>
        /// Copies the edited quantities and the end time, placed on today's date, into the
        /// template. Until this runs, the template's end is unset, because the time setters always
        /// clear it.
        /// </summary>
        public void ToRueckmeldung()
        {
            MdeRueckmeldung.Menge = Menge;
            MdeRueckmeldung.MengeGut = MengeGut;
            MdeRueckmeldung.DatumZeitEnde = DateTime.Today + End;
            this.MdeRueckmeldung.MdeErfasserEnde = SettingsService.MdeUser.UserName;
        }
    }

}
