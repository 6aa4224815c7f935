/*
 * View models for the stock of a position, one set per storage location and one per pallet. Item
 * view models wrap an ArtikelInfoLagerbestand or a PalettenBestandItem and pick a display icon
 * from their Selected state and the blocked-stock flag. Pallet items also pick a colour from the
 * release status. The two list view models start empty, and their item lists, Pickplatz,
 * Hauptlagerplatz and commands are set after construction. NoData and BestandDisplaySumme are
 * recomputed from the current list each time they are read.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using MvvmHelpers;
using MvvmHelpers.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    class PositionInfoLagerbestandItemViewModel : MdeBaseViewModel
    {
        readonly ArtikelInfoLagerbestand _lagerbestandItem;
        bool _selected;

        /// <summary>
        /// Selected takes priority over the Sperrlager flag. A null wrapped item gives an empty
        /// string unless the item is selected.
        /// </summary>
        public string IconCode
        {
            get
            {
                if (Selected)
                    return "\ue834";
                if (_lagerbestandItem == null || !_lagerbestandItem.IstSperrlager)
                    return "";
                return "\ue897";
            }
            // The setter ignores the assigned value. Assigning any value only raises
            // PropertyChanged for IconCode so that bindings read the getter again.
            set => OnPropertyChanged(nameof(IconCode));
        }

        public bool Selected
        {
            get => _selected;
            set
            {
                _selected = value;
                // Only Selected is announced here, so a view bound to IconCode is refreshed only
                // when something also assigns IconCode.
                OnPropertyChanged();
            }
        }

        public string Kurzbezeichnung => _lagerbestandItem?.Kurzbezeichnung;

        public string BestandDisplay => _lagerbestandItem?.BestandDisplay;

        /// <summary>
        /// Bestand and PlatzId read the wrapped item without a null check, so they need a non-null
        /// item, while the two string properties above return null instead.
        /// </summary>
        public decimal Bestand => _lagerbestandItem.Bestand;

        public int PlatzId => _lagerbestandItem.LagerplatzId;

        public PositionInfoLagerbestandItemViewModel(INavigation navigation, ArtikelInfoLagerbestand lagerbestandItem)
        {
            this.Navigation = navigation;

            _lagerbestandItem = lagerbestandItem;
        }
    }

    class PositionInfoLagerbestandViewModel : MdeBaseViewModel
    {
        bool _showSubmitLagerplatz;

        public MdeBelegPosition MdeBelegPosition { get; }

        /// <summary>
        /// A null position gives null, which is not equal to 0, so the row also shows at height 24
        /// in that case.
        /// </summary>
        public int AuspraegungTextRowHeight => MdeBelegPosition?.AuspraegungID != 0 ? 24 : 0;

        public string Pickplatz { get; set; }

        /// <summary>
        /// The row is 22 high when Pickplatz contains non-whitespace text, and otherwise it
        /// collapses to 0.
        /// </summary>
        public int PickPlatzRowHeight => !string.IsNullOrWhiteSpace(Pickplatz) ? 22 : 0;

        public string Hauptlagerplatz { get; set; }

        public bool NoData => !PosInfoLagerbestandList.Any();

        public List<PositionInfoLagerbestandItemViewModel> PosInfoLagerbestandList { get; } = new List<PositionInfoLagerbestandItemViewModel>();

        internal bool ShowSubmitLagerplatz
        {
            get => _showSubmitLagerplatz;
            set
            {
                _showSubmitLagerplatz = value;
                OnPropertyChanged();
            }
        }

        public IAsyncCommand SubmitLagerplatzCommand { get; set; }

        public string BestandDisplaySumme
        {
            get
            {
                // An empty list sums to 0.
                var bestandSumme = PosInfoLagerbestandList.Sum(a => a.Bestand);
                var dezimalstellenbasis = MdeBelegPosition?.ArtikelItem.DezimalstellenBasis;
                // Versandmenge and Staffel use the sales decimal places and Lagermenge uses the
                // stock ones. Any other MengeArt, or a null one, keeps the base decimal places.
                switch (MdeBelegPosition?.MengeArt)
                {
                    case ArtikelMengenart.Versandmenge:
                    case ArtikelMengenart.Staffel:
                        dezimalstellenbasis = MdeBelegPosition?.ArtikelItem.DezimalstellenVK;
                        break;
                    case ArtikelMengenart.Lagermenge:
                        dezimalstellenbasis = MdeBelegPosition?.ArtikelItem.DezimalstellenLager;
                        break;
                }

                // A sum of 3.5 with 0 decimal places would show as "4" under N0. The rule raises
                // the places to 2, so it shows "3.50". A whole-number sum keeps 0 places.
                if (Math.Ceiling(bestandSumme) != bestandSumme && dezimalstellenbasis == 0)
                    dezimalstellenbasis = 2;

                // The number and the unit are separated by two spaces, and a null unit leaves only
                // the number and the spaces. The number is formatted in the current culture.
                return $"{bestandSumme.ToString($"N{dezimalstellenbasis.GetValueOrDefault()}")}  {MdeBelegPosition?.Mengeneinheit}";
            }
        }

        public string BestandDisplaySummeCaption => AppResources.CaptionBestand + " (" + MdeBelegPosition?.Mengeneinheit + ")";

        public PositionInfoLagerbestandViewModel()
        {
        }

        public PositionInfoLagerbestandViewModel(Xamarin.Forms.INavigation navigation, MdeBelegPosition mdeBelegPosition)
        {
            Navigation = navigation;
            MdeBelegPosition = mdeBelegPosition;
        }
    }

    class PositionInfoPalettenbestandItemViewModel : MdeBaseViewModel
    {
        readonly PalettenBestandItem _palettenbestandItem;
        bool _selected;

        public PalettenBestandItem PalettenBestandItem => _palettenbestandItem;

        public string IconCode
        {
            get
            {
                if (Selected)
                    return "\ue834";
                if (_palettenbestandItem == null || !_palettenbestandItem.IstSperrlager)
                    return "";
                return "\ue897";
            }
            set => OnPropertyChanged(nameof(IconCode));
        }

        public bool Selected
        {
            get => _selected;
            set
            {
                _selected = value;
                OnPropertyChanged();
            }
        }
        public string VersandeinheitDisplay => _palettenbestandItem?.VersandeinheitDisplay;

        public string Kurzbezeichnung => _palettenbestandItem?.Kurzbezeichnung;

        public string BestandDisplay => _palettenbestandItem?.BestandDisplay;

        public decimal Bestand => _palettenbestandItem.Bestand;
        public Color FreigabeColor
        {
            get
            {
                // When DatabaseState.HasRvb is false, every item gets Highlight8 whatever its
                // status. Otherwise a null status or 2 gives Highlight3, 1 gives Highlight2, 3
                // gives Highlight8 and 4 gives Highlight4. Any other value gives Transparent, and
                // each resource key must hold a Color for the cast to work.
                if (!DatabaseState.HasRvb)
                    return (Color)Xamarin.Forms.Application.Current.Resources["Highlight8"];
                if (_palettenbestandItem?.Freigabestatus == null || _palettenbestandItem.Freigabestatus == 2)
                    return (Color)Xamarin.Forms.Application.Current.Resources["Highlight3"];
                if (_palettenbestandItem.Freigabestatus == 1)
                    return (Color)Xamarin.Forms.Application.Current.Resources["Highlight2"];
                if (_palettenbestandItem.Freigabestatus == 3)
                    return (Color)Xamarin.Forms.Application.Current.Resources["Highlight8"];
                if (_palettenbestandItem.Freigabestatus == 4)
                    return (Color)Xamarin.Forms.Application.Current.Resources["Highlight4"];
                return Color.Transparent;
            }
        }

        public PositionInfoPalettenbestandItemViewModel(Xamarin.Forms.INavigation navigation, PalettenBestandItem palettebestandItem)
        {
            Navigation = navigation;
            _palettenbestandItem = palettebestandItem;
        }
    }

    class PositionInfoPalettenbestandViewModel : MdeBaseViewModel
    {
        bool _showSubmitLagerplatz;
        public MdeBelegPosition MdeBelegPosition { get; }

        public int AuspraegungTextRowHeight => MdeBelegPosition?.AuspraegungID != 0 ? 24 : 0;

        public string Pickplatz { get; set; }

        public int PickPlatzRowHeight => !string.IsNullOrWhiteSpace(Pickplatz) ? 22 : 0;

        public string Hauptlagerplatz { get; set; }

        public bool NoData => !PosInfoPalettenbestandList.Any();

        public List<PositionInfoPalettenbestandItemViewModel> PosInfoPalettenbestandList { get; } = new List<PositionInfoPalettenbestandItemViewModel>();

        internal bool ShowSubmitLagerplatz
        {
            get => _showSubmitLagerplatz;
            set
            {
                _showSubmitLagerplatz = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Assigned from outside after construction, like the lists and the location strings.
        /// </summary>
        public IAsyncCommand SubmitPalettenPrintCommand { get; set; }

        public string BestandDisplaySumme
        {
            get
            {
                var bestandSumme = PosInfoPalettenbestandList.Sum(a => a.Bestand);
                var dezimalstellenbasis = MdeBelegPosition?.ArtikelItem.DezimalstellenBasis;
                // The cases below that read MdeBelegPosition without ?. are reached only when
                // MengeArt is not null, which requires MdeBelegPosition to be non-null.
                switch (MdeBelegPosition?.MengeArt)
                {
                    case ArtikelMengenart.Versandmenge:
                    case ArtikelMengenart.Staffel:
                        dezimalstellenbasis = MdeBelegPosition.ArtikelItem.DezimalstellenVK;
                        break;
                    case ArtikelMengenart.Lagermenge:
                        dezimalstellenbasis = MdeBelegPosition.ArtikelItem.DezimalstellenLager;
                        break;
                }
                // As in the storage-location list, 0 decimal places become 2 when the sum has a
                // fractional part.
                if (Math.Ceiling(bestandSumme) != bestandSumme && dezimalstellenbasis == 0)
                    dezimalstellenbasis = 2;

                return $"{bestandSumme.ToString($"N{dezimalstellenbasis.GetValueOrDefault()}")}  {MdeBelegPosition?.Mengeneinheit}";
            }
        }

        public string BestandDisplaySummeCaption => AppResources.CaptionBestand + " (" + MdeBelegPosition?.Mengeneinheit + ")";

        public PositionInfoPalettenbestandViewModel()
        {
        }

        public PositionInfoPalettenbestandViewModel(Xamarin.Forms.INavigation navigation, MdeBelegPosition mdeBelegPosition)
        {
            Navigation = navigation;
            MdeBelegPosition = mdeBelegPosition;
        }
    }
}
