/*
 * Holds the cost data for one Auspraegung and Charge of an article within a Mandant, adding
 * identity fields to the cost fields inherited from KostenBaseItem. Each identity setter marks the
 * item dirty only when the value changes. InitAfterRead turns the values currently assigned into a
 * clean baseline. CollectionKey builds the lookup string for an item's identity.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    /// <summary>
    /// Kosteninformation fuer eine Auspraegung+Charge
    /// </summary>
    public class ChargenKostenItem : KostenBaseItem
    {
        private short _mandant;
        private string _artikel;
        private int _auspraegungId;
        private string _charge;
        private int? _faBelId;

        /// <summary>
        /// Identifikation des Mandanten
        /// </summary>
        public short Mandant
        {
            get => _mandant;
            set
            {
                // Unlike the inherited cost setters, these identity setters do not round, and
                // strings are compared by content; assigning an equal value leaves IsDirty as it
                // was and never clears it.
                if (_mandant != value)
                    SetDirty(true);

                _mandant = value;
            }
        }


        /// <summary>
        /// Artikelnummer
        /// </summary>
        public string Artikel
        {
            get => _artikel;
            set
            {
                if (_artikel != value)
                    SetDirty(true);

                _artikel = value;
            }
        }


        /// <summary>
        /// Identifikation der Auspraegung
        /// </summary>
        [SqlColumnNameProperty("AuspraegungID")]
        public int AuspraegungId
        {
            get => _auspraegungId;
            set
            {
                if (_auspraegungId != value)
                    SetDirty(true);

                _auspraegungId = value;
            }
        }


        /// <summary>
        /// Charge
        /// </summary>
        public string Charge
        {
            get => _charge;
            set
            {
                if (_charge != value)
                    SetDirty(true);

                _charge = value;
            }
        }

        /// <summary>
        /// Id des Fertigungsbeleges / VkaAufID
        /// </summary>
        [SqlColumnNameProperty("USER_FaBelID")]
        public int? FaBelId
        {
            get => _faBelId;
            set
            {
                if (_faBelId != value)
                    SetDirty(true);

                _faBelId = value;
            }
        }

        /// <summary>
        /// Shallow copy through MemberwiseClone, so the reference fields such as Artikel and Charge
        /// are shared; the copy's dirty flag is kept equal to this item's.
        /// </summary>
        public ChargenKostenItem Clone()
        {
            var result = (ChargenKostenItem)MemberwiseClone();
            if (result.IsDirty != IsDirty)
                result.SetDirty(IsDirty);
            return result;
        }

        public void InitAfterRead()
        {
            // Order matters: these two assignments can raise the dirty flag, so SetDirty(false)
            // must come last for the item to end up clean; Zusatzkosten is converted to double,
            // null stays null, and the setter rounds it to 8 places.
            PreisOld = Preis;
            ZusatzkostenPro1 = (double?)Zusatzkosten ?? null;
            SetDirty(false);
        }

        public static string CollectionKey(string artikel, int auspraegungId, string charge)
        {
            // Example: "A100", 5, "C1" gives "A100:5:C1"; a null artikel or charge becomes an
            // empty segment, as in "A100:5:".
            return $"{artikel}:{auspraegungId}:{charge}";
        }
    }
}
