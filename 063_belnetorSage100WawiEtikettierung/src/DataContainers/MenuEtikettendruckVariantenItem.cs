/*
 * Holds one variant row of an item as keyed values: item number and AuspraegungId, matchcode, two
 * names, a combined and two separate variant texts, two sort keys and a quantity. Each getter
 * reads the key named by nameof, and each setter writes the same text through the indexer.
 */
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class MenuEtikettendruckVariantenItem : DataContainer
    {
        public MenuEtikettendruckVariantenItem()
        {
        }
        
        public MenuEtikettendruckVariantenItem(IDataContainerElement dc) : base(dc)
        {
        }

        public MenuEtikettendruckVariantenItem Merge(MenuEtikettendruckVariantenItem item)
        {
           
            MenuEtikettendruckVariantenItem merge = new MenuEtikettendruckVariantenItem();
             return merge;
        }
        

        /// <summary>
        /// Typed short, as in GrundlagenItem.
        /// </summary>
        public short Mandant
        {
            get => GetValue<short>(nameof(Mandant));
            set => this["Mandant"] = value;
        }
        
        public string Artikelnummer
        {
            get => GetValue<string>(nameof(Artikelnummer));
            set => this["Artikelnummer"] = value;
        }
        
        public int AuspraegungId
        {
            get => GetValue<int>(nameof(AuspraegungId));
            set => this["AuspraegungId"] = value;
        }
        
        public string Matchcode
        {
            get => GetValue<string>(nameof(Matchcode));
            set => this["Matchcode"] = value;
        }
        
        /// <summary>
        /// Bezeichnung1 and Bezeichnung2 are separate keys, and nothing here joins them.
        /// </summary>
        public string Bezeichnung1
        {
            get => GetValue<string>(nameof(Bezeichnung1));
            set => this["Bezeichnung1"] = value;
        }
        
        public string Bezeichnung2
        {
            get => GetValue<string>(nameof(Bezeichnung2));
            set => this["Bezeichnung2"] = value;
        }
        
        /// <summary>
        /// AuspraegungText is stored independently of Auspraegung1Text and Auspraegung2Text; the
        /// class does not build it from them.
        /// </summary>
        public string AuspraegungText
        {
            get => GetValue<string>(nameof(AuspraegungText));
            set => this["AuspraegungText"] = value;
        }

        public string Auspraegung1Text
        {
            get => GetValue<string>(nameof(Auspraegung1Text));
            set => this["Auspraegung1Text"] = value;
        }

        public string Auspraegung2Text
        {
            get => GetValue<string>(nameof(Auspraegung2Text));
            set => this["Auspraegung2Text"] = value;
        }
        
        /// <summary>
        /// Sortierung1 and Sortierung2 are two int keys; the class does not sort, so any ordering
        /// of rows by them happens in the caller.
        /// </summary>
        public int Sortierung1
        {
            get => GetValue<int>(nameof(Sortierung1));
            set => this["Sortierung1"] = value;
        }
        
        public int Sortierung2
        {
            get => GetValue<int>(nameof(Sortierung2));
            set => this["Sortierung2"] = value;
        }
        
        /// <summary>
        /// Menge is int here, unlike the decimal Menge of the document position item.
        /// </summary>
        public int Menge
        {
            get => GetValue<int>(nameof(Menge));
            set => this["Menge"] = value;
        }
    }
}
