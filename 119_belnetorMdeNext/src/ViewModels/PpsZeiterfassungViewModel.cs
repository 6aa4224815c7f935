/*
 * Holds the screen state of one time booking record (MdeRueckMeldungenItem) and keeps it in step
 * with that record. SetRueckmeldung has to run first, because it stores the record that the Start,
 * End and Duration setters write into; it also sets the mode and readonly flags. End and Duration
 * derive each other through the record: each setter puts a temporary end on it, reads the other
 * value, then clears the end again. The Menge commands take text through GetWaageInput, parse it
 * in the current culture, validate the record, and pull Menge and MengeGut toward each other.
 * ToRueckmeldung writes the screen state into the record for the chosen booking mode.
 */
using System;
using System.Globalization;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Validators;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;
using MvvmHelpers;
using MvvmHelpers.Commands;
using MvvmHelpers.Interfaces;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public class PpsZeiterfassungViewModel : MdeBaseViewModel
    {
        internal bool _closed;
        private FaBelegItem _faBelegItem;
        private FaBelegPositionItem _faBelegPosition;
        private string _belegPositionBezeichnung;
        private bool _belegPositionReadonly;
        private string _mitarbeiter;
        private TimeSpan? _start;
        private bool _startReadonly;
        private string _startError;
        private TimeSpan? _end;
        private string _endText;
        private bool _endReadonly;
        private string _endError;
        private bool _durationReadonly;
        private TimeSpan? _duration;
        private string _durationError;
        private bool _mengeReadonly;
        private decimal? _menge;
        private string _mengeShown;
        private string _mengeGutShown;
        private string _mengeError;
        private bool _mengeGutReadonly;
        private decimal? _mengeGut;
        private string _mengeGutError;

        private bool _isAdminMode;
        private bool _isStandardMode;

        public FaBelegItem FaBeleg
        {
            get => _faBelegItem;
            set
            {
                _faBelegItem = value;
                OnPropertyChanged(nameof(FaBeleg));
                // Both captions embed FaBeleg.Lagermengeneinheit, so they are refreshed with it;
                // otherwise the labels would keep the previous unit.
                OnPropertyChanged(nameof(MengeDescription));
                OnPropertyChanged(nameof(MengeGutDescription));
            }
        }

        public FaBelegPositionItem FaBelegPosition
        {
            get => _faBelegPosition;
            set
            {
                _faBelegPosition = value;
                // A null position clears the label, and since the dimension text then reads null,
                // ShowMemo turns false.
                if (_faBelegPosition == null)
                    BelegPositionBezeichnung = null;
                else
                {
                    // RessourceNummerAg wins when it has visible text, otherwise RessourceNummer
                    // is used. Example: RessourceNummerAg " ", RessourceNummer "M12" and Matchcode
                    // "Saw" give "M12 Saw".
                    var neuNr = string.IsNullOrWhiteSpace(_faBelegPosition.RessourceNummerAg) ? _faBelegPosition.RessourceNummer : _faBelegPosition.RessourceNummerAg;
                    BelegPositionBezeichnung = neuNr + " " + _faBelegPosition.Matchcode;
                }
                // The dimension text is read live from the position, so it is refreshed here.
                // ShowMemo gets its notification from the BelegPositionBezeichnung setter, which
                // runs on both branches.
                OnPropertyChanged(nameof(FaBelegPositionDimensionText));
            }
        }

        public string FaBelegPositionDimensionText
        {
            get => FaBelegPosition?.Dimensionstext;
            // The setter ignores the value and only raises the notification, so assigning anything
            // makes bindings re-read the text. FaBelegCaption, MengeDescription,
            // MengeGutDescription, PauseCaption and PauseIcon work the same way.
            set => OnPropertyChanged(nameof(FaBelegPositionDimensionText));
        }

        public MdeRueckMeldungenItem MdeRueckMeldung { get; private set; }

        public ValidationProcessor Validator { get; set; }

        /// <summary>
        /// Declared with new, so it hides a StartCommand of the base class whenever it is accessed
        /// through this type.
        /// </summary>
        public new IAsyncCommand StartCommand { get; set; }

        public IAsyncCommand RuestenCommand { get; set; }

        public IAsyncCommand PauseCommand { get; set; }

        public IAsyncCommand StopCommand { get; set; }

        public IAsyncCommand SubmitMengeCommand { get; set; }

        public IAsyncCommand SubmitMengeGutCommand { get; set; }

        public IAsyncCommand SubmitEndTimeCommand { get; set; }

        public IAsyncCommand SubmitDurationCommand { get; set; }

        public IAsyncCommand SubmitFaInputCommand { get; set; }

        public IAsyncCommand SelectFaBelegPositionCommand { get; set; }

        public IAsyncCommand ShowMemoCommand { get; set; }

        public bool ShowMemo => !string.IsNullOrEmpty(FaBelegPositionDimensionText);

        public string FaBelegCaption
        {
            // With no FaBeleg the caption is "Auftrag " with nothing after it, because
            // string.Format writes null as empty.
            get => string.Format("Auftrag {0}", FaBeleg?.BelId);
            set => OnPropertyChanged(nameof(FaBelegCaption));
        }

        public string BelegPositionBezeichnung
        {
            get => _belegPositionBezeichnung;
            set
            {
                _belegPositionBezeichnung = value; OnPropertyChanged(nameof(BelegPositionBezeichnung));
                OnPropertyChanged(nameof(ShowMemo));
            }
        }

        public bool BelegPositionReadonly
        {
            get => _belegPositionReadonly;
            set
            {
                _belegPositionReadonly = value;
                OnPropertyChanged(nameof(BelegPositionReadonly));
            }
        }

        public string Mitarbeiter
        {
            get => _mitarbeiter;
            set
            {
                _mitarbeiter = value;
                OnPropertyChanged(nameof(Mitarbeiter));
            }
        }

        public TimeSpan? Start
        {
            get => _start;
            set
            {
                _start = value;
                // Keeps the date already on DatumZeitStart, or today when there is none, and
                // replaces only the time of day. A null value makes DatumZeitStart null, because
                // adding a null TimeSpan? to a DateTime gives null. MdeRueckMeldung must already
                // be set, which SetRueckmeldung does.
                DateTime baseDate = MdeRueckMeldung.DatumZeitStart?.Date ?? DateTime.Today;
                MdeRueckMeldung.DatumZeitStart = baseDate + _start;

                OnPropertyChanged(nameof(Start));
            }
        }

        public bool StartReadonly
        {
            get => _startReadonly;
            set
            {
                _startReadonly = value;
                OnPropertyChanged(nameof(StartReadonly));
            }
        }

        public string StartError
        {
            get => _startError;
            set
            {
                _startError = value;
                OnPropertyChanged(nameof(StartError));
                OnPropertyChanged(nameof(StartHasError));
            }
        }

        public bool StartHasError => !string.IsNullOrEmpty(StartError);

        public TimeSpan? End
        {
            get => _end;
            set
            {
                _end = value;
                // The end is put on the record only long enough to read its Duration, then cleared
                // again. _duration is written directly rather than through Duration, whose setter
                // would call SetDuration and rewrite _end. A null value gives a null end and so
                // the record's duration for no end.
                MdeRueckMeldung.DatumZeitEnde = DateTime.Now.Date + value;
                _duration = MdeRueckMeldung.Duration;
                MdeRueckMeldung.DatumZeitEnde = null;
                OnPropertyChanged(nameof(End));
                OnPropertyChanged(nameof(Duration));
            }
        }

        public string EndText
        {
            get => _endText;
            set
            {
                _endText = value;
                OnPropertyChanged(nameof(EndText));
            }
        }

        public bool EndReadonly
        {
            get => _endReadonly;
            set
            {
                _endReadonly = value;
                OnPropertyChanged(nameof(EndReadonly));
            }
        }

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

        public bool DurationReadonly
        {
            get => _durationReadonly;
            set
            {
                _durationReadonly = value;
                OnPropertyChanged(nameof(DurationReadonly));
            }
        }

        public TimeSpan? Duration
        {
            get => _duration;
            set
            {
                _duration = value;
                // SetDuration derives DatumZeitEnde from the start. Only its time of day is kept
                // in _end, and the end on the record is cleared again. If SetDuration leaves the
                // end null, End stays null.
                MdeRueckMeldung.SetDuration(value);
                _end = MdeRueckMeldung.DatumZeitEnde?.TimeOfDay;
                MdeRueckMeldung.DatumZeitEnde = null;
                OnPropertyChanged(nameof(Duration));
                OnPropertyChanged(nameof(End));
            }
        }

        public string DurationError
        {
            get => _durationError;
            set
            {
                _durationError = value;
                OnPropertyChanged(nameof(DurationError));
                OnPropertyChanged(nameof(DurationHasError));
            }
        }

        public bool DurationHasError => !string.IsNullOrEmpty(DurationError);

        public bool MengeReadonly
        {
            get => _mengeReadonly;
            set
            {
                _mengeReadonly = value;
                OnPropertyChanged(nameof(MengeReadonly));
            }
        }

        public decimal? Menge
        {
            // Both reading and writing round to FaBeleg.DezimalstellenLager places with the
            // default to-even rule of Math.Round. With 2 places, 1.005 becomes 1.00 and 1.015
            // becomes 1.02. A null stays null without touching FaBeleg; any value needs FaBeleg
            // set.
            get => _menge.HasValue ? Math.Round((decimal) _menge, (int) FaBeleg.DezimalstellenLager) : _menge;
            set
            {
                _menge = value.HasValue ? Math.Round((decimal) value, (int) FaBeleg.DezimalstellenLager) : value;
                OnPropertyChanged(nameof(Menge));
            }
        }

        public string MengeShown
        {
            // Holds the text as returned by GetWaageInput and then formatted, while Menge holds
            // the parsed, rounded number.
            get => _mengeShown;
            set
            {
                _mengeShown = value;
                OnPropertyChanged(nameof(MengeShown));
            }
        }

        public string MengeGutShown
        {
            get => _mengeGutShown;
            set
            {
                _mengeGutShown = value;
                OnPropertyChanged(nameof(MengeGutShown));
            }
        }

        public string MengeDescription
        {
            // Without a FaBeleg the unit part is empty, so the caption ends in "()".
            get => $"{AppResources.CaptionMenge} ({FaBeleg?.Lagermengeneinheit})";
            set => OnPropertyChanged(nameof(MengeDescription));
        }

        public string MengeError
        {
            get => _mengeError;
            set
            {
                _mengeError = value;
                OnPropertyChanged(nameof(MengeError));
                OnPropertyChanged(nameof(MengeHasError));
            }
        }

        public bool MengeHasError => !string.IsNullOrEmpty(MengeError);

        public bool MengeGutReadonly
        {
            get => _mengeGutReadonly;
            set
            {
                _mengeGutReadonly = value;
                OnPropertyChanged(nameof(MengeGutReadonly));
            }
        }

        public decimal? MengeGut
        {
            get => _mengeGut.HasValue ? Math.Round((decimal) _mengeGut, (int) FaBeleg.DezimalstellenLager) : _mengeGut;
            set
            {
                _mengeGut = value.HasValue ? Math.Round((decimal) value, (int) FaBeleg.DezimalstellenLager) : value;
                OnPropertyChanged(nameof(MengeGut));
            }
        }

        public string MengeGutDescription
        {
            get => $"{AppResources.CaptionGutMenge} ({FaBeleg?.Lagermengeneinheit})"; 
            set => OnPropertyChanged(nameof(MengeGutDescription));
        }

        public string MengeGutError
        {
            get => _mengeGutError;
            set
            {
                _mengeGutError = value;
                OnPropertyChanged(nameof(MengeGutError));
                OnPropertyChanged(nameof(MengeGutHasError));
            }
        }

        public bool MengeGutHasError => !string.IsNullOrEmpty(MengeGutError);

        public string PauseCaption
        {
            // Empty until a record is set; after that it shows the resume caption while the record
            // is paused and the pause caption while it is not.
            get => MdeRueckMeldung == null ? string.Empty : (MdeRueckMeldung.IsPaused ? AppResources.CaptionResume : AppResources.CaptionPause);
            set
            {
                OnPropertyChanged(nameof(PauseCaption)); 
            }
        }

        public string PauseIcon
        {
            // Chooses between two icon glyphs on the same IsPaused test as PauseCaption, and is
            // empty before a record is set.
            get => MdeRueckMeldung == null ? string.Empty : (MdeRueckMeldung.IsPaused ? "\uE1C4" : "\uE1A2");
            set
            {
                OnPropertyChanged(nameof(PauseIcon));
            }
        }

        public bool IsAdminMode
        {
            get { return _isAdminMode; }
            set
            {
                _isAdminMode = value;
                OnPropertyChanged(nameof(IsAdminMode));
            }
        }

        public bool IsStandardMode
        {
            get { return _isStandardMode; }
            set
            {
                _isStandardMode = value;
                OnPropertyChanged(nameof(IsStandardMode));
            }
        }

        public PpsZeiterfassungViewModel()
        {

            SubmitMengeCommand = new AsyncCommand(async () =>
            {
                try
                {
                    MengeShown = await GetWaageInput(MengeShown, decimal.Zero);

                    // Empty input leaves Menge and the record untouched.
                    if (string.IsNullOrWhiteSpace(MengeShown))
                        return;

                    // The text is normalised by FormatMengeCurrentCulture and then parsed with
                    // CurrentCulture. Text that still does not parse stays on screen but is not
                    // applied.
                    MengeShown = await FormatMengeCurrentCulture(MengeShown);

                    if (!decimal.TryParse(MengeShown, NumberStyles.Number, CultureInfo.CurrentCulture, out var menge))
                        return;

                    // An unchanged value skips validation and the balancing below.
                    if (Menge == menge)
                        return;

                    Menge = menge;
                    MdeRueckMeldung.Menge = Menge;
                    // On failed validation both the record and Menge fall back to 0, not null, and
                    // the balancing below still runs with that 0.
                    if (! await Validator.Validate(MdeRueckMeldung))
                    {
                        MdeRueckMeldung.Menge = default(decimal);
                        Menge = default(decimal);
                    }

                    // MengeGut is set to Menge when MengeGut is larger than Menge, when it is
                    // empty or 0 while Menge is positive, or whenever MengeGut is readonly.
                    // Example: Menge 5 with MengeGut 8 gives MengeGut 5, and Menge 5 with no
                    // MengeGut also gives MengeGut 5.
                    if (Menge < MengeGut || (MengeGut.GetValueOrDefault() == decimal.Zero && Menge > decimal.Zero || MengeGutReadonly))
                        MengeGut = Menge;

                    // After that, Menge is set to MengeGut when Menge is larger, when Menge is 0
                    // or empty while MengeGut is positive, or whenever Menge is readonly.
                    if (MengeGut < Menge || (Menge.GetValueOrDefault() == decimal.Zero && MengeGut > decimal.Zero || MengeReadonly))
                        Menge = MengeGut;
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
                    MengeGutShown = await GetWaageInput(MengeGutShown, decimal.Zero);

                    if (string.IsNullOrWhiteSpace(MengeGutShown))
                        return;

                    MengeGutShown = await FormatMengeCurrentCulture(MengeGutShown);

                    if (!decimal.TryParse(MengeGutShown, NumberStyles.Number, CultureInfo.CurrentCulture, out var mengeGut))
                        return;

                    // An unchanged value skips validation.
                    if (MengeGut == mengeGut)
                        return;

                    MengeGut = mengeGut;
                    MdeRueckMeldung.Menge = Menge;
                    // A failed validation resets MengeGut to 0 and returns before any balancing,
                    // unlike in SubmitMengeCommand.
                    if (!await Validator.Validate(MdeRueckMeldung))
                    {
                        MdeRueckMeldung.Menge = default(decimal);
                        MengeGut = default(decimal);
                        return;
                    }

                    // A MengeGut above Menge raises Menge to match: Menge 3 with MengeGut 5 gives
                    // Menge 5. A lower MengeGut leaves Menge as it is.
                    if (MengeGut > Menge)
                        Menge = MengeGut;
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
                try
                {
                    if (!End.HasValue)
                    {
                        // A cleared End clears the duration too. _duration is written directly so
                        // that the Duration setter does not call SetDuration with null.
                        _duration = null;
                        MdeRueckMeldung.DatumZeitEnde = null;
                        OnPropertyChanged(nameof(Duration));
                        return;
                    }

                    // Here the end stays on the record, together with the current user as
                    // MdeErfasserEnde, so that the validator sees both.
                    MdeRueckMeldung.DatumZeitEnde = DateTime.Today + End;
                    MdeRueckMeldung.MdeErfasserEnde = SettingsService.MdeUser.UserName;

                    var msg = await new MdeRueckmeldungEndDateValidator().ValidateAsync(null, MdeRueckMeldung);

                    // Only an Error message blocks the submit; any other message type clears
                    // EndError and goes on.
                    if (msg.Type == ValidationMessageType.Error)
                    {
                        EndError = msg.Message;
                        return;
                    }

                    EndError = null;
                    // The Duration setter recalculates End from this duration and then clears
                    // DatumZeitEnde on the record again.
                    Duration = MdeRueckMeldung.Duration;
                    return;
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            SubmitDurationCommand = new AsyncCommand(async () =>
            {
                try
                {
                    DurationError = null;
                    EndError = null;

                    // An empty duration only clears the two errors.
                    if (!Duration.HasValue)
                        return;

                    MdeRueckMeldung.SetDuration(Duration);
                    // Relies on SetDuration leaving an end on the record. The End setter then
                    // re-derives the duration and clears that end.
                    End = MdeRueckMeldung.DatumZeitEnde.Value.TimeOfDay;

                    // Runs the end-time validation so that a bad result shows in EndError. The
                    // check covers the public setter having set the command to null.
                    if (SubmitEndTimeCommand != null)
                        await SubmitEndTimeCommand.ExecuteAsync();
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });

            ShowMemoCommand = new AsyncCommand(async () =>
            {
                try
                {
                    // The memo page shows the dimension text, with FaBelegCaption and Mitarbeiter
                    // as its two titles.
                    var page = new MemoPage(SettingsService)
                    {
                        Memo = FaBelegPositionDimensionText,
                        Title1 = FaBelegCaption,
                        Title2 = Mitarbeiter
                    };

                    await Navigation.PushAsync(page);
                }
                catch (Exception ex)
                {
                    ShowError(ex.Message);
                }
            });
        }

        public void SetRueckmeldung(MdeRueckMeldungenItem mdeRmItem, ZeitRmMode mode)
        {
            // Stored first, because the Start and End setters below write into this record.
            MdeRueckMeldung = mdeRmItem;

            // Only the time of day is passed on. The Start setter puts it back on the record's own
            // start date, so DatumZeitStart ends as it was.
            TimeSpan? start = mdeRmItem.DatumZeitStart == null ? (TimeSpan?)(null) : ((DateTime)mdeRmItem.DatumZeitStart).TimeOfDay;

            Start = start;

            // Outside New mode, End is preset to the current time plus one second, and the End
            // setter fills Duration from it. In New mode End and Duration keep their values.
            if (mode != ZeitRmMode.New)
                End = DateTime.Now.AddSeconds(1).TimeOfDay;

            // The two mode flags are always opposite. The position can be edited only in Admin
            // mode on a new record.
            IsAdminMode = mode == ZeitRmMode.Admin;
            IsStandardMode = mode != ZeitRmMode.Admin;
            BelegPositionReadonly = true;
            if (mode == ZeitRmMode.Admin && MdeRueckMeldung.New)
                BelegPositionReadonly = false;
        }

        /// <summary>
        /// Copies the screen state into the record. An end booking writes quantities and end time
        /// and closes an open pause at the end time. Start, setup or pause bookings clear the quantities;
        /// on a running record a pause booking then moves step by step: pause start, pause end, and
        /// after that an end with the multiple-pause flag.
        /// </summary>
        public void ToRueckmeldung(ZeitErfassungMode zeitErfassungMode)
        {
            // Without a selected position, the record keeps the position it already has.
            if (FaBelegPosition != null)
                MdeRueckMeldung.SetFaBelegPosition(FaBelegPosition);

            // A Mandant of 0 counts as unset and is taken from the settings.
            if (MdeRueckMeldung.Mandant == 0)
                MdeRueckMeldung.Mandant = SettingsService.Mandant;

            if (zeitErfassungMode == ZeitErfassungMode.Ende)
            {
                MdeRueckMeldung.Menge = Menge;
                MdeRueckMeldung.MengeGut = MengeGut;
                // A null End gives a null DatumZeitEnde here.
                MdeRueckMeldung.DatumZeitEnde = DateTime.Today + End;
                MdeRueckMeldung.MdeErfasserEnde = SettingsService.MdeUser.UserName;

                // A pause that was started but never ended is closed at the booking's end time.
                if (MdeRueckMeldung.PauseStart != null && MdeRueckMeldung.PauseEnde == null)
                    MdeRueckMeldung.PauseEnde = MdeRueckMeldung.DatumZeitEnde;
            }
            else
            {
                MdeRueckMeldung.IstRuestenBool = zeitErfassungMode == ZeitErfassungMode.Ruesten;
                MdeRueckMeldung.Menge = default(decimal?);
                MdeRueckMeldung.MengeGut = default(decimal?);

                if (MdeRueckMeldung.New)
                {
                    // a new record starts running: the pause steps below belong to a running one
                }
                else if (MdeRueckMeldung.PauseStart == null)
                {
                    // Every step takes its time as today plus End. A null End stamps null, so
                    // PauseStart stays unset and the next call tries this step again.
                    MdeRueckMeldung.PauseStart = DateTime.Today + End;
                }
                else if (MdeRueckMeldung.PauseEnde == null)
                {
                    MdeRueckMeldung.PauseEnde = DateTime.Today + End;
                }
                else
                {
                    MdeRueckMeldung.DatumZeitEnde = DateTime.Today + End;
                    MdeRueckMeldung.MdeErfasserEnde = SettingsService.MdeUser.UserName;
                    MdeRueckMeldung.IsMultiplePauseStart = true;
                }
            }

        }

    }
}
