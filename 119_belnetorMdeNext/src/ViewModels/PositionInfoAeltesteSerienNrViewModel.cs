/*
 * Turns an article's stock entry into display rows, one per serial number, and holds those rows in
 * an observable collection for a page listing the oldest serial numbers.
 * ArtikelInfoAeltesteSerienNr extends SeriennummerItem with the article's short name,
 * blocked-store flag and unit, plus a colour derived from the release status. The view model owns
 * only the collection and the navigation; this class itself never fills the collection.
 */
using MvvmHelpers;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.ViewModels
{
    internal class ArtikelInfoAeltesteSerienNr : SeriennummerItem
    {
        public string Kurzbezeichnung { get; set; }
        public bool IstSperrlager { get; set; }
        public string Mengeneinheit { get; set; }
        /// <summary>
        /// Maps the release status to a colour from the application resources. When
        /// DatabaseState.HasRvb is false every row gets Highlight8. Otherwise null or 2 gives
        /// Highlight3, 1 gives Highlight2, 3 gives Highlight8, 4 gives Highlight4, and any other
        /// value is transparent. All four keys have to exist in Application.Current.Resources.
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
        /// Builds one row per serial number, each carrying the article's short name, blocked-store
        /// flag and unit. Seriennummern must not be null, because Any is called on it.
        /// </summary>
        public static List<ArtikelInfoAeltesteSerienNr> ToArtikelInfoLagerbestandList(ArtikelBestandItem bestandItem)
        {
            List<ArtikelInfoAeltesteSerienNr> artikelInfoAeltestesMhdList =
                new List<ArtikelInfoAeltesteSerienNr>();
            if (bestandItem.Seriennummern.Any())
            {
                foreach (var charge in bestandItem.Seriennummern)
                {
                    artikelInfoAeltestesMhdList.Add(new ArtikelInfoAeltesteSerienNr()
                    {
                        Kurzbezeichnung = bestandItem.Kurzbezeichnung,
                        Seriennummer = charge.Seriennummer,
                        Verfallsdatum = charge.Verfallsdatum,
                        Freigabestatus = charge.Freigabestatus,
                        IstSperrlager = bestandItem.IstSperrlager,
                        Mengeneinheit = bestandItem.Mengeneinheit
                    });
                }
            }
            else
            {
                // Without serial numbers, a single row holding only the article fields is added.
                // The result therefore always holds at least one row, and the page still shows the
                // article.
                artikelInfoAeltestesMhdList.Add(new ArtikelInfoAeltesteSerienNr()
                {
                    Kurzbezeichnung = bestandItem.Kurzbezeichnung,
                    IstSperrlager = bestandItem.IstSperrlager,
                    Mengeneinheit = bestandItem.Mengeneinheit
                });
            }
            return artikelInfoAeltestesMhdList;
        }
    }

    internal class PositionInfoAeltesteSerienNrViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Evaluated at each read from the current collection contents, so it is true exactly while
        /// the collection is empty.
        /// </summary>
        public bool NoData
            => !PositionInfoAltesteSerienNrViewModelShow.Any();

        public ObservableRangeCollection<ArtikelInfoAeltesteSerienNr>
            PositionInfoAltesteSerienNrViewModelShow { get; }
        = new ObservableRangeCollection<ArtikelInfoAeltesteSerienNr>();

        public PositionInfoAeltesteSerienNrViewModel() { }
        public PositionInfoAeltesteSerienNrViewModel(INavigation navigation)
        {
            Navigation = navigation;
        }
    }
}
