/*
 * Wraps an MdeBelegartenItem for binding in Xamarin.Forms views, deriving a per-user caption,
 * colour, favourite state and a capped count badge from it. Assigning Belegart raises change
 * notifications for every property derived from it, and assigning AnzahlSollBelege does the same
 * for the count display and its visibility. UserName and SettingsService raise nothing, so they
 * should be set before Belegart for the first notifications to reflect them.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using System;
using System.ComponentModel;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Views
{
    public class BelegartViewItem : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }


        public string UserName { get; set; }
        private MdeBelegartenItem _belegart;
        public MdeBelegartenItem Belegart
        {
            get { return _belegart; }
            set
            {
                _belegart = value;
                // Only these four names are raised; Bezeichnung also depends on UserName and
                // SettingsService, which never notify.
                OnPropertyChanged("Favorite");
                OnPropertyChanged("FavoriteMenuItemCaption");
                OnPropertyChanged("Bezeichnung");
                OnPropertyChanged("FarbeIdHex");
            }
        }
        public bool Favorite { get { return Belegart!=null && Belegart.Favorite; } }
        public string Bezeichnung
        {
            get
            {
                if (Belegart == null) return null;

                var title = Belegart.Bezeichnung;
                // Without a user name the title is returned untranslated, even when
                // SettingsService is set.
                if (string.IsNullOrWhiteSpace(UserName))
                    return title;
                // The first favourite of type MdeBelegart whose user name matches
                // case-insensitively and has a non-blank Matchcode replaces the title.
                if (Belegart.Favoriten.Exists(a => a.Typ == FavoritTyp.MdeBelegart 
                    && a.UserName.ToLower() == UserName.ToLower()
                    &&!string.IsNullOrWhiteSpace(a.Matchcode)
                    ))
                    title = Belegart.Favoriten.Find(a => a.Typ == FavoritTyp.MdeBelegart
                            && a.UserName.ToLower() == UserName.ToLower()
                            && !string.IsNullOrWhiteSpace(a.Matchcode)).Matchcode;
                // Translation runs on whichever text was chosen, the Matchcode or the plain
                // Bezeichnung.
                if (SettingsService != null)
                    return SettingsService.GetTranslation(title);
                return title;
            }
        }
        public Color FarbeIdHex
        {
            get 
            {
                // The "Interactive" resource is the colour used when there is no user, no Belegart
                // or no matching favourite colour.
                var defaultColor = (Color)Application.Current.Resources["Interactive"];

                if (string.IsNullOrWhiteSpace(UserName) || Belegart == null)
                    return defaultColor;
                // Uses the same user match as Bezeichnung, but requires a non-blank FarbeIdHex,
                // which Color.FromHex then parses.
                if (Belegart.Favoriten.Exists(a => a.Typ == FavoritTyp.MdeBelegart
                    && a.UserName.ToLower() == UserName.ToLower()
                    &&!string.IsNullOrWhiteSpace(a.FarbeIdHex)
                    ))
                    defaultColor = Color.FromHex(Belegart.Favoriten.Find(a => a.Typ == FavoritTyp.MdeBelegart
                                && a.UserName.ToLower() == UserName.ToLower()
                                && !string.IsNullOrWhiteSpace(a.FarbeIdHex)).FarbeIdHex);
                return defaultColor;
            }
        }
        public bool AnzahlSollBelegeVisble { get { return AnzahlSollBelege > 0; } 
            set
            {
                // The assigned value is ignored; setting this only makes bound views read the
                // getter again.
                OnPropertyChanged("AnzahlSollBelegeVisble");
            }
        }
        private int _anzahlSollBelege = 0;
        public int AnzahlSollBelege
        {
            get { return _anzahlSollBelege; }
            set 
            {
                _anzahlSollBelege = value;
                OnPropertyChanged("AnzahlSollBelegeShow");
                OnPropertyChanged("AnzahlSollBelegeVisble");
            }
        }
        /// <summary>
        /// Caps the badge text, so 42 shows "42" and 150 shows "99+".
        /// </summary>
        public string AnzahlSollBelegeShow { get { return _anzahlSollBelege <= 99 ? _anzahlSollBelege.ToString() : "99+"; } }
        public string FavoriteMenuItemCaption { get
            {
                return this.Favorite ? AppResources.FavouritesEdit : AppResources.FavouritesAdd;
            }
            set
            {
                // As with AnzahlSollBelegeVisble, the value is discarded and only a refresh is
                // raised.
                OnPropertyChanged("FavoriteMenuItemCaption");
            }
        }
        /// <summary>
        /// Optional; when null, Bezeichnung returns untranslated text.
        /// </summary>
        public Data.Services.ISettingsService SettingsService { get; set; }
    }
}
