/*
 * Supplies the bindable state for a screen that captures a single MdeBelegPosition. Most values
 * are computed on each read from the current position and from MdeBuilder's MdeBeleg, SollBeleg
 * and MdeBelegart settings. Their setters ignore the assigned value and only raise
 * PropertyChanged, so other code refreshes the view by assigning to them. Assigning
 * MdeBelegPosition recolors the bar and raises notifications for a fixed set of dependents.
 * Several getters dereference MdeBuilder and its MdeBelegart or MdeBeleg without a null check, so
 * MdeBuilder must be set before the view reads them.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        public ICommand SelectLagerPlatzCommand { get; set; }
        public ICommand SelectArtikelCommand { get; set; }
        public ICommand SubmitLagerPlatzCommand { get; set; }
        public ICommand SubmitArtikelCommand { get; set; }
        public ICommand SubmitAutoArtikelCommand { get; set; }
        public ICommand HandleMengeInputCommand { get; set; }
        public ICommand SaveBelegCommand { get; set; }
        public ICommand ShowMdeBelegKopfInfoCommand { get; set; }
        public ICommand OnlineProduktionStartCommand { get; set; }
        public ICommand OnlineProduktionEndeCommand { get; set; }
        public ICommand OnlineKomisionierungCommand { get; set; }
        public ICommand OnlineKomisionierungMasterCommand { get; set; }
        public ICommand ShowPositionsCommand { get; set; }
        public ICommand DeletePositionCommand { get; set; }
        public ICommand ShowPhotoCommand { get; set; }
        public ICommand ShowPositionInfoCommand { get; set; }
        public ICommand SkipPositionCommand { get; set; }
        public ICommand LeerInventurLagerplatzCommand { get; set; }
        public ICommand SelectMengeArtCommand { get; set; }

        /// <summary>
        /// Async callback run from the PositionsCreated setter; the returned Task is not awaited,
        /// so the setter returns before the callback finishes.
        /// </summary>
        public Func<Task> PositionCreatedChanged { get; set; }

        private string _titleCaption1;
        public string TitleCaption1
        {
            get => _titleCaption1;
            set
            {
                _titleCaption1 = value;
                OnPropertyChanged(nameof(TitleCaption1));
            }
        }

        private string _titleCaption2;
        public string TitleCaption2
        {
            get => _titleCaption2;
            set
            {
                _titleCaption2 = value;
                OnPropertyChanged(nameof(TitleCaption2));
            }
        }
        public bool TitleCaption2Visible => !string.IsNullOrWhiteSpace(TitleCaption2);

        private MdeBelegPosition _mdePos;
        public MdeBelegPosition MdeBelegPosition
        {
            get => _mdePos;
            // Only the dependents named below are re-read after a position change; other computed
            // values, such as AuspraegungTextShown, SollChargen and the Bezeichnung texts, need
            // their own notification.
            set
            {
                _mdePos = value;
                // Receives null when either the position or its SollBelegPosition is null.
                ChangeBarBackgroundColor(_mdePos?.SollBelegPosition?.FarbeIdHex);
                OnPropertyChanged(nameof(MdeBelegPosition));
                OnPropertyChanged(nameof(Menge));
                OnPropertyChanged(nameof(MengeBezeichnung));
                OnPropertyChanged(nameof(BilderCount));
                OnPropertyChanged(nameof(LagerkennungReadonly));
                OnPropertyChanged(nameof(VeNummerReadonly));
                OnPropertyChanged(nameof(LeerInventurLagerplatzVisible));
                OnPropertyChanged(nameof(MengeEntryReadonly));
                OnPropertyChanged(nameof(InfoIconEnabled));
                OnPropertyChanged(nameof(InfoIconColor));
                OnPropertyChanged(nameof(BilderIconEnabled));
                OnPropertyChanged(nameof(BilderIconColor));
                OnPropertyChanged(nameof(RestMenge));
            }
        }

        private bool _showNoSollPosVorschlag;

        /// <summary>
        /// True only when a builder exists, its MdeBelegart has IstInventurBool set and the current
        /// position has a Lagerplatz; a null position yields false.
        /// </summary>
        public bool LeerInventurLagerplatzVisible
        {
            get
            {
                if (MdeBuilder == null)
                    return false;

                if (!MdeBuilder.MdeBelegart.IstInventurBool)
                    return false;

                if (MdeBelegPosition?.Lagerplatz == null)
                    return false;

                return true;
            }
        }

        /// <summary>
        /// Visible only for a SollBeleg that is not virtual and whose MdeBelegart has a non-zero
        /// VerbucheSollpositionenPruefeRest property.
        /// </summary>
        public bool SkipPositionVisible
        {
            get
            {
                if (MdeBuilder == null)
                    return false;

                if (MdeBuilder.SollBeleg == null)
                    return false;

                if (MdeBuilder.SollBeleg.IsVirtuell)
                    return false;

                if (MdeBuilder.MdeBelegart.GetProperty<short>(MdeBelegArtProperties.VerbucheSollpositionenPruefeRest) == 0)
                    return false;

                return true;
            }
        }

        /// <summary>
        /// True when every SollBeleg position is Fullfilled, the current position has no
        /// Artikelnummer (a null position counts as empty) and MinAnzPositionenReached holds; an
        /// empty SollBeleg passes the Fullfilled check.
        /// </summary>
        public bool ShowFinishedLabelPosition
        {
            get
            {
                if (MdeBuilder == null)
                    return false;

                if (MdeBuilder.SollBeleg == null)
                    return false;

                if (MdeBuilder.SollBeleg.Positionen.Exists(a => !a.Fullfilled))
                    return false;

                if (!string.IsNullOrWhiteSpace(MdeBelegPosition?.Artikelnummer))
                    return false;

                if (!MinAnzPositionenReached)
                    return false;

                return true;
            }
            // The assigned value is discarded: assigning anything only raises PropertyChanged so
            // the view re-reads the getter, and the other computed properties below follow the
            // same pattern.
            set => OnPropertyChanged("ShowFinishedLabelPosition");
        }

        /// <summary>
        /// Requires the finished state plus an open _inKommProcess, while
        /// ShowFinishedLabelSaveBeleg goes through SaveEnabled, which needs _inKommProcess false,
        /// so the two labels are never true together.
        /// </summary>
        public bool ShowFinishedLabelOnlineKomm
        {
            get
            {
                if (!ShowFinishedLabelPosition)
                    return false;

                if (!_inKommProcess)
                    return false;

                return true;
            }
            set => OnPropertyChanged("ShowFinishedLabelOnlineKomm");
        }
        public bool ShowFinishedLabelSaveBeleg
        {
            get
            {
                if (!ShowFinishedLabelPosition)
                    return false;

                if (!SaveEnabled)
                    return false;

                return true;
            }
            set => OnPropertyChanged("ShowFinishedLabelSaveBeleg");
        }

        public bool ShowNoSollPosVorschlag
        {
            get => _showNoSollPosVorschlag;
            set
            {
                _showNoSollPosVorschlag = value;
                OnPropertyChanged(nameof(ShowNoSollPosVorschlag));
            }
        }

        /// <summary>
        /// A MaxAnzahlPositionen of zero or less disables the limit. Otherwise it counts entries
        /// from PositionenFlattern whose PosType is in PosTypesArtVeInv and whose MdeBelPosStID is
        /// null or 0. For example, a maximum of 5 and five such entries gives true.
        /// </summary>
        public bool ShowMaxPositionsReached
        {
            get
            {
                if (!(MdeBuilder.MdeBelegart.MaxAnzahlPositionen > 0))
                    return false;

                return MdeBuilder.MdeBelegart.MaxAnzahlPositionen <= MdeBuilder.MdeBeleg.PositionenFlattern().Count(a => Constants.PosTypesArtVeInv.Contains(a.PosType) && (!a.MdeBelPosStID.HasValue || a.MdeBelPosStID == 0));
            }
            set => OnPropertyChanged("ShowMaxPositionsReached");
        }

        private bool _showNoSollPosVorschlagArtikel;
        public bool ShowNoSollPosVorschlagArtikel
        {
            get => _showNoSollPosVorschlagArtikel;
            set
            {
                _showNoSollPosVorschlagArtikel = value;
                OnPropertyChanged(nameof(ShowNoSollPosVorschlagArtikel));
            }
        }

        private bool _showOnlineKomm;
        public bool ShowOnlineKomm
        {
            // The stored flag is also masked by InOnlineProduktionMode, so entering production
            // mode hides it on the next read even though the flag itself is unchanged.
            get => _showOnlineKomm && !MdeBuilder.InOnlineProduktionMode;
            set
            {
                _showOnlineKomm = value;
                OnPropertyChanged(nameof(ShowOnlineKomm));
            }
        }
        /// <summary>
        /// Drives OnlineKommBezeichnung, SaveEnabled, ShowOnlineKommMaster and
        /// ShowFinishedLabelOnlineKomm.
        /// </summary>
        private bool _inKommProcess;
        private bool _saved;
        private MdeBeleg _ppsSubBeleg;
        /// <summary>
        /// Requires master mode Je_Artikel, no production mode and at least one position. The last
        /// top-level position must be KommissionierungEnde, or KommissionierungStart while
        /// _inKommProcess is false. The parentheses group only those two last-position tests; the
        /// other conditions apply to both.
        /// </summary>
        public bool ShowOnlineKommMaster
        {
            get => MdeBuilder.MdeBelegart.OnlinekommissionierungMasterModus == (short)OnlineKommMasterModus.Je_Artikel
                && !MdeBuilder.InOnlineProduktionMode
                && MdeBuilder.MdeBeleg.Positionen.Count > 0
                && ((!_inKommProcess && MdeBuilder.MdeBeleg.Positionen.LastOrDefault()?.PosType == MdePositionsType.KommissionierungStart)
                || MdeBuilder.MdeBeleg.Positionen.LastOrDefault()?.PosType == MdePositionsType.KommissionierungEnde);
            set => OnPropertyChanged("ShowOnlineKommMaster");
        }
        public string OnlineKommBezeichnung => _inKommProcess ? AppResources.CaptionVeAbschliessen : AppResources.CaptionVeStarten;

        /// <summary>
        /// The comparison with true treats a missing ArtikelItem or a null flag as false, so the
        /// start button stays hidden until a production article is on the position.
        /// </summary>
        public bool ShowOnlineProdStart => MdeBuilder.MdeBelegart.OnlineProduktionModus == OnlineProduktionModus.Zieht && !MdeBuilder.InOnlineProduktionMode && MdeBelegPosition?.ArtikelItem?.IstFertigungsartikelBool == true;
        public bool ShowOnlineProdEnde => MdeBuilder.InOnlineProduktionMode;

        public string OnlineProdBezeichnung => MdeBuilder.InOnlineProduktionMode ? AppResources.CaptionOnlineProdEnd : AppResources.CaptionOnlineProdStart;

        /// <summary>
        /// Counts only top-level Positionen, unlike ShowMaxPositionsReached, which uses
        /// PositionenFlattern. Entries count when their PosType is in PosTypesArtVeInv and their
        /// MdeBelPosStID is null or 0. With MinAnzahlPositionen 0 this is true even for an empty
        /// MdeBeleg. With 2, one article position plus one with MdeBelPosStID 7 gives a count of 1,
        /// so the result is false.
        /// </summary>
        public bool MinAnzPositionenReached
        {
            get => MdeBuilder.MdeBeleg.Positionen.Count(a => Constants.PosTypesArtVeInv.Contains(a.PosType) && (!a.MdeBelPosStID.HasValue || a.MdeBelPosStID == 0)) >= MdeBuilder.MdeBelegart.MinAnzahlPositionen;
            set
            {
                OnPropertyChanged(nameof(MinAnzPositionenReached));
            }
        }

        public bool SaveEnabled
        {
            // Saving is blocked while a commissioning run is open and while the master button is
            // showing, besides the minimum position count.
            get => !_inKommProcess && MinAnzPositionenReached && !ShowOnlineKommMaster;
            set
            {
                OnPropertyChanged(nameof(SaveEnabled));
            }
        }

        public Color SubmitColor
        {
            get => SaveEnabled ? (Color)Application.Current.Resources["Success"] : (Color)Application.Current.Resources["Gray"];
            set => OnPropertyChanged("SubmitColor");
        }

        private string _kurzbezeichnung;
        public string Kurzbezeichnung
        {
            get => _kurzbezeichnung;
            set
            {
                _kurzbezeichnung = value;
                OnPropertyChanged(nameof(Kurzbezeichnung));
            }
        }

        private string _kurzbezeichnungScanned;
        public string KurzbezeichnungScanned
        {
            get => _kurzbezeichnungScanned;
            set
            {
                _kurzbezeichnungScanned = value;
                OnPropertyChanged(nameof(KurzbezeichnungScanned));
            }
        }

        private string _veNummer;
        public string VENummer
        {
            get => _veNummer;
            set
            {
                _veNummer = value;
                OnPropertyChanged(nameof(VENummer));
                OnPropertyChanged(nameof(LagerkennungReadonly));
            }
        }

        private string _veNummerScanned;
        public string VENummerScanned
        {
            get => _veNummerScanned;
            set
            {
                _veNummerScanned = value;
                OnPropertyChanged(nameof(VENummerScanned));
            }
        }

        private ArtikelMengenart _mengenart;
        public ArtikelMengenart Mengenart
        {
            get => _mengenart;
            set
            {
                _mengenart = value;
                OnPropertyChanged(nameof(Mengenart));
            }
        }

        /// <summary>
        /// Assigned only inside the class; most getters here read through it.
        /// </summary>
        public MdeBelegBuilderBase MdeBuilder { get; private set; }

        /// <summary>
        /// Joins up to two parts with a space: AuspraegungText when the article has a non-blank
        /// Variante, and the NotActive caption in parentheses when Aktiv is 0. With no article, the
        /// result is an empty string, which makes AuspraegungTextShownVisible false.
        /// </summary>
        public string AuspraegungTextShown
        {
            get
            {
                var result = new List<string>();

                if (!string.IsNullOrWhiteSpace(MdeBelegPosition?.ArtikelItem?.Variante))
                    result.Add(MdeBelegPosition?.AuspraegungText);
                if (MdeBelegPosition?.ArtikelItem?.Aktiv == 0)
                    result.Add("(" + AppResources.NotActive + ")");

                return string.Join(" ", result.ToArray());
            }
        }
        public bool AuspraegungTextShownVisible => !string.IsNullOrWhiteSpace(AuspraegungTextShown);
        /// <summary>
        /// Charge text from SollChargen takes precedence over the position's own Bezeichnung2.
        /// </summary>
        public string Bezeichnung2
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(SollChargen))
                    return SollChargen;
                return MdeBelegPosition?.Bezeichnung2;
            }
            set => OnPropertyChanged(nameof(Bezeichnung2));
        }
        /// <summary>
        /// Reading visibility also raises a change for Bezeichnung2, so each visibility evaluation
        /// makes the view re-read the text.
        /// </summary>
        public bool Bezeichnung2Visible
        {
            get
            {
                var result = Bezeichnung2;
                OnPropertyChanged(nameof(Bezeichnung2));

                return !string.IsNullOrWhiteSpace(result);
            }
        }
        public string Bezeichnung3 => MdeBelegPosition?.Bezeichnung3;
        public bool Bezeichnung3Visible => !string.IsNullOrWhiteSpace(MdeBelegPosition?.Bezeichnung3);
        public string Bezeichnung4 => MdeBelegPosition?.Bezeichnung4;
        public bool Bezeichnung4Visible => !string.IsNullOrWhiteSpace(MdeBelegPosition?.Bezeichnung4);
        public string Bezeichnung5 => MdeBelegPosition?.Bezeichnung5;
        public bool Bezeichnung5Visible => !string.IsNullOrWhiteSpace(MdeBelegPosition?.Bezeichnung5);
        public string Bezeichnung6 => MdeBelegPosition?.Bezeichnung6;
        public bool Bezeichnung6Visible => !string.IsNullOrWhiteSpace(MdeBelegPosition?.Bezeichnung6);
        public string Bezeichnung7 => MdeBelegPosition?.Bezeichnung7;
        public bool Bezeichnung7Visible => !string.IsNullOrWhiteSpace(MdeBelegPosition?.Bezeichnung7);

        /// <summary>
        /// Returns null when SollChargenModus is 0, there is no SollBelegPosition, or its
        /// Referenzen hold no Chargen. Otherwise it lists each Charge with its quantity formatted
        /// to MengeBasisNKS decimals. For example, charges A 5 and B 2.5, NKS 2 and base unit kg
        /// against position unit Stk give the CaptionCharge text followed by " (kg): A (5.00), B
        /// (2.50)" under an English culture.
        /// </summary>
        public string SollChargen
        {
            get
            {
                if (MdeBuilder.MdeBelegart.SollChargenModus == 0)
                    return null;

                if (MdeBelegPosition?.SollBelegPosition == null)
                    return null;

                var chList = MdeBelegPosition.SollBelegPosition.Referenzen.SelectMany(a => a.Chargen);
                if (!chList.Any())
                    return null;

                var chargenText = chList.Select(a => $"{a.Charge} ({a.Menge.GetValueOrDefault().ToString($"N{MdeBelegPosition.SollBelegPosition.MengeBasisNKS.GetValueOrDefault()}")})");

                // The base unit is appended only when it differs from the position's
                // Mengeneinheit, because otherwise the quantities are already in the shown unit.
                var bEinheit = MdeBelegPosition.SollBelegPosition.MengeBasiseinheit != MdeBelegPosition.Mengeneinheit ? " (" + MdeBelegPosition.SollBelegPosition.MengeBasiseinheit + ")" : "";

                return AppResources.CaptionCharge + bEinheit + ": " + string.Join(", ", chargenText);
            }
            set => OnPropertyChanged("SollChargen");
        }

        /// <summary>
        /// Builds a hint that converts the remaining quantity, reading from the SollBelegPosition
        /// when present and otherwise from the captured position.
        /// </summary>
        public string MengeInfoTextShown
        {
            get
            {
                if (MdeBelegPosition == null || MdeBelegPosition.ArtikelItem == null)
                    return null;
                var pos = MdeBelegPosition.SollBelegPosition ?? MdeBelegPosition;
                // A RestMenge that is null, zero or negative falls back to 1, so the hint then
                // shows the conversion for a single unit.
                var restMenge = pos.RestMenge > 0 ? pos.RestMenge.GetValueOrDefault() : 1;
                var result = new List<string>();
                // A null MengeArt also passes the non-zero test. Factors of 0 and 1 are skipped
                // because they convert nothing. For example, RestMenge 3, MengeUmrechnung 12 and
                // MengeBasisNKS 0 give 36, followed by the base unit if Chargenpflicht is set and
                // by the Seriennummern caption if Nachweispflicht is set.
                if (pos.MengeArt != 0 && pos.MengeUmrechnung.GetValueOrDefault() != 1 && pos.MengeUmrechnung.GetValueOrDefault() != 0)
                {

                    var liefermenge = (pos.MengeUmrechnung.GetValueOrDefault() * restMenge).ToString($"N{pos.MengeBasisNKS.GetValueOrDefault()}");
                    if (pos.ArtikelItem.Chargenpflicht.GetValueOrDefault() != 0)
                        result.Add(liefermenge + " " + pos.MengeBasiseinheit);
                    if (pos.ArtikelItem.Nachweispflicht.GetValueOrDefault() != 0)
                        result.Add(liefermenge + " " + AppResources.CaptionSeriennummern);
                }
                if (ColliHelper.IsColliErfassung(MdeBuilder, pos))
                {
                    var colliMengenCalc = new MengenCalculatorColli(MdeBuilder, pos);
                    var anz = colliMengenCalc.GetAnzahlCollies(restMenge, pos.MengeArt.GetValueOrDefault());

                    // A colli count of 0 is left out so the hint does not show zero packages.
                    if (anz != 0)
                    {
                        result.Add(anz.ToString("N0") + " " + AppResources.Colli);
                    }
                }

                // Null when neither the conversion nor the colli part produced text, which also
                // hides the hint through MengeInfoTextShownVisible.
                if (!result.Any())
                    return null;

                // The parts are joined with " / " and placed after the remaining quantity, which
                // is formatted to MengeNKS decimals, and the position's Mengeneinheit.
                return string.Format(AppResources.MengeInfoText, restMenge.ToString($"N{pos.MengeNKS.GetValueOrDefault()}"), MdeBelegPosition.Mengeneinheit, string.Join(" / ", result));
            }
        }
        public bool MengeInfoTextShownVisible => !string.IsNullOrWhiteSpace(MengeInfoTextShown);

        private string _menge;
        public string Menge
        {
            get => _menge;
            set
            {
                _menge = value;
                OnPropertyChanged(nameof(Menge));
            }
        }

        public string MengeBezeichnung
        {
            get
            {
                return string.IsNullOrEmpty(MdeBelegPosition?.Mengeneinheit) ? AppResources.CaptionMenge : AppResources.CaptionMenge + " (" + MdeBelegPosition?.Mengeneinheit + ")";
            }
            set => OnPropertyChanged(nameof(MengeBezeichnung));
        }

        public string RestMenge
        {
            // Rounds to MengeNKS decimals with decimal Math.Round, which rounds halves to even:
            // 2.445 with NKS 2 gives 2.44, and 2.456 gives 2.46. Null when there is no position or
            // no RestMenge, which hides the badge through RestMengeVisible.
            get => MdeBelegPosition != null && MdeBelegPosition.RestMenge.HasValue ? Math.Round(MdeBelegPosition.RestMenge.GetValueOrDefault(), (int)MdeBelegPosition.MengeNKS.GetValueOrDefault()).ToString(CultureInfo.CurrentCulture) : null;
            set
            {
                OnPropertyChanged(nameof(RestMenge));
            }
        }

        /// <summary>
        /// Zero remaining gives Success and negative gives Error; a positive value, a null
        /// RestMenge and a missing position all fall through to SuccessLight.
        /// </summary>
        public Color RestMengeBadgeColor
        {
            get
            {
                if (MdeBelegPosition?.RestMenge == 0)
                    return (Color)Application.Current.Resources["Success"];
                if (MdeBelegPosition?.RestMenge < 0)
                {
                    return (Color)Application.Current.Resources["Error"];
                }
                return (Color)Application.Current.Resources["SuccessLight"];
            }
            set => OnPropertyChanged("RestMengeBadgeColor");
        }
        public bool RestMengeVisible
        {
            get => RestMenge != null;
            set => OnPropertyChanged("RestMengeVisible");
        }

        public bool SelectMengeArtVisible
        {
            // Shown only when the MdeBelegart's ErfassungMengenartenCount property is non-zero.
            get => MdeBuilder.MdeBelegart.GetProperty<short>(MdeBelegArtProperties.ErfassungMengenartenCount) != 0;
            set => OnPropertyChanged("SelectMengeArtVisible");
        }

        public List<MdeBelegPositionReferenzSn> Serien
        {
            get => _serien;
            set
            {
                _serien = value;
                OnPropertyChanged(nameof(Serien));
            }
        }

        public bool BilderIconEnabled
        {
            get
            {
                // Depends only on whether the device supports media capture, not on the current
                // position.
                if (!MediaPicker.IsCaptureSupported)
                    return false;

                return true;
            }
        }

        public Color BilderIconColor
        {
            get
            {
                if (!BilderIconEnabled)
                    return (Color)Application.Current.Resources["Disabled"];
                return (Color)Application.Current.Resources["Interactive"];
            }
            set => OnPropertyChanged("BilderIconColor");
        }

        public bool InfoIconEnabled
        {
            get
            {
                if (MdeBelegPosition == null)
                    return false;

                if (MdeBelegPosition.PosType == MdePositionsType.Inventur)
                    return false;

                if (MdeBelegPosition.ArtikelItem == null)
                    return false;

                return true;
            }
            set => OnPropertyChanged("InfoIconEnabled");
        }

        public Color InfoIconColor
        {
            get
            {
                if (!InfoIconEnabled)
                    return (Color)Application.Current.Resources["Disabled"];
                return (Color)Application.Current.Resources["Interactive"];
            }
            set => OnPropertyChanged("InfoIconColor");
        }

        /// <summary>
        /// The position's photos are checked only when the MdeBeleg itself has none, because one
        /// match is enough to show the counter.
        /// </summary>
        public bool BilderVisible
        {
            get
            {
                var result = MdeBuilder.MdeBeleg.Bilder.Any();
                if (!result && MdeBelegPosition != null)
                    result = MdeBelegPosition.Bilder.Any();
                return result;
            }
            set
            {
                OnPropertyChanged("BilderVisible");
                OnPropertyChanged("BilderCount");
            }
        }
        public string BilderCount
        {
            get
            {
                if (!BilderVisible)
                    return null;
                var bilderVisible = MdeBuilder.MdeBeleg.Bilder.Count;
                var posBilder = MdeBelegPosition?.Bilder.Count ?? 0;
                // When MdeBelegPosition is null, posBilder counts as 0, so only the document
                // photos are counted; BilderVisible only lets this through if the document
                // itself has photos.
                var anz = (bilderVisible + posBilder).ToString();
                // Any total with two or more digits, i.e. 10 or more, is shown as "9+"; for
                // example, 4 document photos plus 7 position photos give "9+".
                return anz.Length > 1 ? "9+" : anz;
            }
            set => OnPropertyChanged("BilderCount");
        }

        /// <summary>
        /// Uses the same count rule as MinAnzPositionenReached. Null for zero, so
        /// PositionsCreatedVisible hides the badge. Counts of three or more digits, i.e. 100 or
        /// more, show as "99+".
        /// </summary>
        public string PositionsCreated
        {
            get
            {
                if (!MdeBuilder.MdeBeleg.Positionen.Any())
                    return null;
                var anz = MdeBuilder.MdeBeleg.Positionen.Count(a => Constants.PosTypesArtVeInv.Contains(a.PosType) && (!a.MdeBelPosStID.HasValue || a.MdeBelPosStID == 0));
                if (anz == 0)
                    return null;
                return anz.ToString().Length > 2 ? "99+" : anz.ToString();
            }
            set
            {
                OnPropertyChanged("PositionsCreated");
                PositionCreatedChanged?.Invoke();
            }
        }
        public bool PositionsCreatedVisible => !string.IsNullOrWhiteSpace(PositionsCreated);

        /// <summary>
        /// Icon glyph string bound by the view.
        /// </summary>
        public string DetailIcon => "\uE745";

        /// <summary>
        /// Ratio of quantity already handled to total quantity. The numerator is the Menge of own
        /// positions with PosType in PosTypesArtVe, plus the Menge of SollBeleg positions locked by
        /// another user. The denominator is the own Menge plus the SollBeleg's total RestMenge. For
        /// example, own 4, locked 2 and RestMenge 6 give 6 / 10 = 0.6. Without a SollBeleg the
        /// ratio is own/own, or 1 when the divisor is 0, so it is always 1.
        /// </summary>
        public decimal Progress
        {
            get
            {
                var value1 = MdeBuilder.MdeBeleg.Positionen
                   .Where(a => Constants.PosTypesArtVe.Contains(a.PosType))
                   .Sum(a => a.Menge.GetValueOrDefault());
                var value2 = MdeBuilder.SollBeleg != null
                    ? MdeBuilder.SollBeleg.Positionen.Where(a => a.IsLockedByAnotherUser).Sum(a => a.Menge.GetValueOrDefault())
                    : 0;
                var valueMax2 = MdeBuilder.SollBeleg != null
                    ? MdeBuilder.SollBeleg.Positionen.Sum(a => a.RestMenge.GetValueOrDefault())
                    : 0;
                var valueMax = valueMax2 + value1;

                return valueMax != 0 ? (value1 + value2) / valueMax : 1;
            }
            set => OnPropertyChanged("Progress");
        }

        public bool MdeUserHandModeRight
        {
            // True when there is no MdeUser or its Handmodus is 0; any other Handmodus value gives
            // false.
            get => (int?)(SettingsService.MdeUser?.Handmodus ?? 0) == 0;
        }
    }
}
