/*
 * Wraps one record of keyed values as typed properties. Each getter reads through GetValue with
 * the property's own name as key, and each setter writes that same name through the container's
 * indexer, so the string in both must stay equal.
 */
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Core.DataContainers;
// ReSharper disable InconsistentNaming

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class ArtikelstammArtikelEANItem : DataContainer
    {
        public ArtikelstammArtikelEANItem()
        {
        }
        
        public ArtikelstammArtikelEANItem(IDataContainerElement dc) : base(dc)
        {
        }

        /// <summary>
        /// Held as short here, while some other containers in this namespace type their Mandant as
        /// int, so copying a value between them needs a conversion.
        /// </summary>
        public short Mandant
        {
            get => GetValue<short>(nameof(Mandant));
            set => this["Mandant"] = value;
        }
        
        public int Nummer
        {
            get => GetValue<int>(nameof(Nummer));
            set => this["Nummer"] = value;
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
        
        public string EANNummer
        {
            get => GetValue<string>(nameof(EANNummer));
            set => this["EANNummer"] = value;
        }
    }
}
