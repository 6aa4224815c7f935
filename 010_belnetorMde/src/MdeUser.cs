/*
 * A user record whose ten printer and label settings fall back to the user's group. Each getter
 * returns the user's own value when that value is not blank or when Gruppe is blank, and otherwise
 * returns the matching value from GruppeItem. GruppeItem is excluded from SQL through
 * SqlIgnoreProperty, and while it is null the fallback yields null. Each setter stores the raw
 * value, so reading a value back after setting it can give a different result.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
    public class MdeUser
    {
        private string _druckerEK;
        private string _druckerVK;
        private string _druckerLager;
        private string _druckerPps;
        private string _druckerKom;
        private string _etikettKom;
        private string _druckerMischpalette;
        private string _etikettMischpalette;
        private string _druckerVaterpalette;
        private string _etikettVaterpalette;

        public string UserName { get; set; }
        public string Description { get; set; }
        public string Gruppe { get; set; }
        public string EMail { get; set; }

        /// <summary>
        /// Password and Passwort are independent auto-properties, so setting one does not change
        /// the other.
        /// </summary>
        [Obsolete("This property is obsolete. Use Passwort instead.", false)]
        public string Password { get; set; }
        public string Passwort { get; set; }
        public Guid RowGuid { get; set; }

        public string DruckerEK
        {
            // For example, _druckerEK ' ' with Gruppe 'Lager' returns GruppeItem.DruckerEK, while
            // _druckerEK ' ' with Gruppe null returns the blank ' ' unchanged.
            get { return !string.IsNullOrWhiteSpace(_druckerEK) || string.IsNullOrWhiteSpace(Gruppe) ? _druckerEK : GruppeItem?.DruckerEK; }
            // Assigning a blank or null here makes the getter fall back to the group as soon as
            // Gruppe is set.
            set { _druckerEK = value; }
        }

        public string DruckerVK
        {
            get { return !string.IsNullOrWhiteSpace(_druckerVK) || string.IsNullOrWhiteSpace(Gruppe) ? _druckerVK : GruppeItem?.DruckerVK; }
            set { _druckerVK = value; }
        }

        public string DruckerLager
        {
            get { return !string.IsNullOrWhiteSpace(_druckerLager) || string.IsNullOrWhiteSpace(Gruppe) ? _druckerLager : GruppeItem?.DruckerLager; }
            set { _druckerLager = value; }
        }

        public string DruckerPps
        {
            get { return !string.IsNullOrWhiteSpace(_druckerPps) || string.IsNullOrWhiteSpace(Gruppe) ? _druckerPps : GruppeItem?.DruckerPps; }
            set { _druckerPps = value; }
        }

        public string DruckerKom
        {
            get { return !string.IsNullOrWhiteSpace(_druckerKom) || string.IsNullOrWhiteSpace(Gruppe) ? _druckerKom : GruppeItem?.DruckerKom; }
            set { _druckerKom = value; }
        }

        public string EtikettKom
        {
            // The label settings follow the same rule as the printers, each reading the same-named
            // property of GruppeItem.
            get { return !string.IsNullOrWhiteSpace(_etikettKom) || string.IsNullOrWhiteSpace(Gruppe) ? _etikettKom : GruppeItem?.EtikettKom; }
            set { _etikettKom = value; }
        }

        public string DruckerMischpalette
        {
            get { return !string.IsNullOrWhiteSpace(_druckerMischpalette) || string.IsNullOrWhiteSpace(Gruppe) ? _druckerMischpalette : GruppeItem?.DruckerMischpalette; }
            set { _druckerMischpalette = value; }
        }

        public string EtikettMischpalette
        {
            get { return !string.IsNullOrWhiteSpace(_etikettMischpalette) || string.IsNullOrWhiteSpace(Gruppe) ? _etikettMischpalette : GruppeItem?.EtikettMischpalette; }
            set { _etikettMischpalette = value; }
        }

        public string DruckerVaterpalette
        {
            get { return !string.IsNullOrWhiteSpace(_druckerVaterpalette) || string.IsNullOrWhiteSpace(Gruppe) ? _druckerVaterpalette : GruppeItem?.DruckerVaterpalette; }
            set { _druckerVaterpalette = value; }
        }

        public string EtikettVaterpalette
        {
            // The last of the ten fallbacks; a new setting added to MdeUserGruppe needs its own
            // field and getter of this form here.
            get { return !string.IsNullOrWhiteSpace(_etikettVaterpalette) || string.IsNullOrWhiteSpace(Gruppe) ? _etikettVaterpalette : GruppeItem?.EtikettVaterpalette; }
            set { _etikettVaterpalette = value; }
        }

        public string Mitarbeiternummer { get; set; }
        public bool Aktiv { get; set; }
        public string Sprache { get; set; }
        public short? Geschaeftsjahr { get; set; }
        public string Kartennummer { get; set; }
        public bool? AutoAnmeldungModus { get; set; }
        public string IstbelegView { get; set; }
        public short? Handmodus { get; set; }
        public string Standort { get; set; }
        public bool? IstWartung { get; set; }

        /// <summary>
        /// The printer and label getters read the group values from here.
        /// </summary>
        [SqlIgnoreProperty]
        public MdeUserGruppe GruppeItem { get; set; }
    }
}
