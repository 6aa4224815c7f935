/*
 * Turns an article's stock entry into display rows, one per batch, with expiry date, stock and
 * release status. The rows are held in an observable collection for a page listing the oldest
 * best-before dates. ArtikelInfoAeltestesMhd extends ChargeBestandItem with article fields,
 * formatted stock and caption texts, and a colour derived from the release status. The view model
 * owns only the collection and the navigation; this class never fills the collection.
 */
using MvvmHelpers;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;

namespace belnetor.Mde.Next.ViewModels
{
    internal class ArtikelInfoAeltestesMhd : ChargeBestandItem
    {
        public string Kurzbezeichnung { get; set; }
        public bool IstSperrlager { get; set; }
        public string Mengeneinheit { get; set; }
        public short Dezimalstellen { get; set; }
        /// <summary>
        /// A fractional Bestand with Dezimalstellen 0 is shown with two decimals. For example,
        /// 12.25 gives "12.25" instead of a whole number, while 12 with 0 gives "12". A configured
        /// count above zero is used unchanged.
        /// </summary>
        public string BestandDisplay
        {
            get
            {
                short dezimalstellen = Dezimalstellen;
                if (System.Math.Ceiling(Bestand) != Bestand && dezimalstellen == 0)
                    dezimalstellen = 2;
                return Bestand.ToString($"N{dezimalstellen}");
            }
        }
        /// <summary>
        /// Appends the unit in brackets to the resource caption, for example the caption followed
        /// by " (kg)". A null unit leaves empty brackets.
        /// </summary>
        public string BestandDisplayCaption => AppResources.CaptionBestand + " (" + Mengeneinheit + ")";

        /// <summary>
        /// Uses the same colour rules as the serial-number rows. Highlight8 applies whenever
        /// DatabaseState.HasRvb is false. Otherwise null or 2 gives Highlight3, 1 gives Highlight2,
        /// 3 gives Highlight8, 4 gives Highlight4, and anything else is transparent.
        /// </summary>
        public Color FreigabeColor
        {
            get
            {
                if (!DatabaseState.HasRvb)
                    return (Color)Application.Current.Resources["Highlight8"];
                if (Freigabestatus == null || Freigabestatus == 2)
                    return (Color)Application.Current.Resources["Highlight3"];
                if (Freigabestatus == 1)
                    return (Color)Application.Current.Resources["Highlight2"];
                if (Freigabestatus == 3)
                    return (Color)Application.Current.Resources["Highlight8"];
                if (Freigabestatus == 4)
                    return (Color)Application.Current.Resources["Highlight4"];
                return Color.Transparent;
            }
        }

        /// <summary>
        /// Creates one row per batch. Batch number, stock, expiry and release status come from the
        /// batch; short name, blocked-store flag, unit and decimal places come from the article.
        /// Chargen must not be null.
        /// </summary>
        public static List<ArtikelInfoAeltestesMhd> ToArtikelInfoLagerbestandList(ArtikelBestandItem bestandItem)
        {
            List<ArtikelInfoAeltestesMhd> artikelInfoAeltestesMhdList =
                new List<ArtikelInfoAeltestesMhd>();
            if (bestandItem.Chargen.Any())
            {
                foreach (var charge in bestandItem.Chargen)
                {
                    artikelInfoAeltestesMhdList.Add(new ArtikelInfoAeltestesMhd()
                    {
                        Kurzbezeichnung = bestandItem.Kurzbezeichnung,
                        Charge = charge.Charge,
                        Bestand = charge.Bestand,
                        Verfallsdatum = charge.Verfallsdatum,
                        Freigabestatus = charge.Freigabestatus,
                        IstSperrlager = bestandItem.IstSperrlager,
                        Mengeneinheit = bestandItem.Mengeneinheit,
                        Dezimalstellen = bestandItem.Dezimalstellen
                    });
                }
            }
            else
            {
                // Without batches, one row with the article fields only is returned. Bestand and
                // Dezimalstellen stay at their defaults here, so BestandDisplay shows "0".
                artikelInfoAeltestesMhdList.Add(new ArtikelInfoAeltestesMhd()
                {
                    Kurzbezeichnung = bestandItem.Kurzbezeichnung,
                    IstSperrlager = bestandItem.IstSperrlager,
                    Mengeneinheit = bestandItem.Mengeneinheit
                });
            }
            return artikelInfoAeltestesMhdList;
        }
    }

    internal class PositionInfoAeltestesMhdViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// True exactly while the collection is empty, evaluated at the time it is read.
        /// </summary>
        public bool NoData
            => !PositionInfoAltesteMhdViewModelShow.Any();

        public ObservableRangeCollection<ArtikelInfoAeltestesMhd> PositionInfoAltesteMhdViewModelShow { get; }
            = new ObservableRangeCollection<ArtikelInfoAeltestesMhd>();

        public PositionInfoAeltestesMhdViewModel() { }
        /// <summary>
        /// Stores the navigation passed in; the parameterless constructor leaves it unset.
        /// </summary>
        public PositionInfoAeltestesMhdViewModel(INavigation navigation)
        {
            Navigation = navigation;
        }
    }
}
