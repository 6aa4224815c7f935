/*
 * Maps report and printer names for one Mandant and user across a series of areas, each area
 * stored as two string keys ending in Bericht and Drucker. Every property reads and writes a key
 * equal to its own name. The container therefore holds a flat set of strings with no nesting, and
 * nothing ties a report to its printer.
 */
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class DruckerBerichtZuordnungItem : DataContainer
    {
        public DruckerBerichtZuordnungItem()
        {
        }
        
        public DruckerBerichtZuordnungItem(IDataContainerElement dc) : base(dc)
        {
        }

        /// <summary>
        /// Typed int here but short in the Grundlagen and menu containers, so values moved between
        /// them need a cast.
        /// </summary>
        public int Mandant
        {
            get => GetValue<int>(nameof(Mandant));
            set => this["Mandant"] = value;
        }
        /// <summary>
        /// Mandant and UserName are the only fields outside the report and printer pairs; the class
        /// does no lookup by either value.
        /// </summary>
        public string UserName
        {
            get => GetValue<string>(nameof(UserName));
            set => this["UserName"] = value;
        }

        /// <summary>
        /// Each Bericht key has a matching Drucker key with the same prefix, for example EkBericht
        /// with EkDrucker; a setter on one never touches the other.
        /// </summary>
        public string EkBericht
        {
            get => GetValue<string>(nameof(EkBericht));
            set => this["EkBericht"] = value;
        }
       
        public string EkDrucker
        {
            get => GetValue<string>(nameof(EkDrucker));
            set => this["EkDrucker"] = value;
        }
       
        public string VkBericht
        {
            get => GetValue<string>(nameof(VkBericht));
            set => this["VkBericht"] = value;
        }
       
        public string VkDrucker
        {
            get => GetValue<string>(nameof(VkDrucker));
            set => this["VkDrucker"] = value;
        }
       
        /// <summary>
        /// MenuBericht and MenuDrucker sit beside the Ek, Vk and Lager pairs and follow the same
        /// two-key layout.
        /// </summary>
        public string MenuBericht
        {
            get => GetValue<string>(nameof(MenuBericht));
            set => this["MenuBericht"] = value;
        }
       
        public string MenuDrucker
        {
            get => GetValue<string>(nameof(MenuDrucker));
            set => this["MenuDrucker"] = value;
        }
       
        public string LagerBericht
        {
            get => GetValue<string>(nameof(LagerBericht));
            set => this["LagerBericht"] = value;
        }
       
        public string LagerDrucker
        {
            get => GetValue<string>(nameof(LagerDrucker));
            set => this["LagerDrucker"] = value;
        }
       
        /// <summary>
        /// The Fa entries come in three pairs, Fa, FaPos and FaFertigmeldung, each with its own
        /// keys, so setting FaBericht leaves FaPosBericht and FaFertigmeldungBericht as they were.
        /// </summary>
        public string FaBericht
        {
            get => GetValue<string>(nameof(FaBericht));
            set => this["FaBericht"] = value;
        }
        public string FaDrucker
        {
            get => GetValue<string>(nameof(FaDrucker));
            set => this["FaDrucker"] = value;
        }
       
        public string FaPosBericht
        {
            get => GetValue<string>(nameof(FaPosBericht));
            set => this["FaPosBericht"] = value;
        }
       
        public string FaPosDrucker
        {
            get => GetValue<string>(nameof(FaPosDrucker));
            set => this["FaPosDrucker"] = value;
        }
       
        public string FaFertigmeldungBericht
        {
            get => GetValue<string>(nameof(FaFertigmeldungBericht));
            set => this["FaFertigmeldungBericht"] = value;
        }
       
        public string FaFertigmeldungDrucker
        {
            get => GetValue<string>(nameof(FaFertigmeldungDrucker));
            set => this["FaFertigmeldungDrucker"] = value;
        }
       
        /// <summary>
        /// Arbeitsplatz and Arbeitsgang are distinct pairs even though their names share a prefix.
        /// </summary>
        public string ArbeitsplatzBericht
        {
            get => GetValue<string>(nameof(ArbeitsplatzBericht));
            set => this["ArbeitsplatzBericht"] = value;
        }
       
        public string ArbeitsplatzDrucker
        {
            get => GetValue<string>(nameof(ArbeitsplatzDrucker));
            set => this["ArbeitsplatzDrucker"] = value;
        }
       
        public string ArbeitsgangBericht
        {
            get => GetValue<string>(nameof(ArbeitsgangBericht));
            set => this["ArbeitsgangBericht"] = value;
        }
        public string ArbeitsgangDrucker
        {
            get => GetValue<string>(nameof(ArbeitsgangDrucker));
            set => this["ArbeitsgangDrucker"] = value;
        }
       
        /// <summary>
        /// Adresse has two pairs, AdresseBeleg and AdresseStamm, kept under separate keys.
        /// </summary>
        public string AdresseBelegBericht
        {
            get => GetValue<string>(nameof(AdresseBelegBericht));
            set => this["AdresseBelegBericht"] = value;
        }
       
        public string AdresseBelegDrucker
        {
            get => GetValue<string>(nameof(AdresseBelegDrucker));
            set => this["AdresseBelegDrucker"] = value;
        }
       
        public string AdresseStammBericht
        {
            get => GetValue<string>(nameof(AdresseStammBericht));
            set => this["AdresseStammBericht"] = value;
        }
       
        public string AdresseStammDrucker
        {
            get => GetValue<string>(nameof(AdresseStammDrucker));
            set => this["AdresseStammDrucker"] = value;
        }
       
        /// <summary>
        /// The Mitarbeiter and Anlagen pairs follow the same pattern: one string key for the report
        /// and one for the printer.
        /// </summary>
        public string MitarbeiterBericht
        {
            get => GetValue<string>(nameof(MitarbeiterBericht));
            set => this["MitarbeiterBericht"] = value;
        }
       
        public string MitarbeiterDrucker
        {
            get => GetValue<string>(nameof(MitarbeiterDrucker));
            set => this["MitarbeiterDrucker"] = value;
        }
       
        public string AnlagenBericht
        {
            get => GetValue<string>(nameof(AnlagenBericht));
            set => this["AnlagenBericht"] = value;
        }
       
        public string AnlagenDrucker
        {
            get => GetValue<string>(nameof(AnlagenDrucker));
            set => this["AnlagenDrucker"] = value;
        }
    }
}
