/*
 * Holds one batch or serial number row for an item and its AuspraegungId as keyed values named
 * after the properties. Each row carries expiry, stock and quantity figures and a selection flag.
 */
using System;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class MenuEtikettendruckChargenSerienNrItem : DataContainer
    {
        public MenuEtikettendruckChargenSerienNrItem()
        {
        }
        
        public MenuEtikettendruckChargenSerienNrItem(IDataContainerElement dc) : base(dc)
        {
        }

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
        
        public string Charge
        {
            get => GetValue<string>(nameof(Charge));
            set => this["Charge"] = value;
        }

        public DateTime Verfallsdatum
        {
            get => GetValue<DateTime>(nameof(Verfallsdatum));
            set => this["Verfallsdatum"] = value;
        }
        
        /// <summary>
        /// Bestand and Menge are both int here and kept apart; nothing in the class checks Menge
        /// against Bestand.
        /// </summary>
        public int Bestand
        {
            get => GetValue<int>(nameof(Bestand));
            set => this["Bestand"] = value;
        }
        
        public int Menge
        {
            get => GetValue<int>(nameof(Menge));
            set => this["Menge"] = value;
        }
        
        /// <summary>
        /// Charge and Seriennummer are separate keys, with ChargeSerienNrModus stored beside them
        /// as a short; the class does not tie the mode to which of the two is filled.
        /// </summary>
        public string Seriennummer
        {
            get => GetValue<string>(nameof(Seriennummer));
            set => this["Seriennummer"] = value;
        }
        
        /// <summary>
        /// A bool flag per row; the class keeps no count of selected rows, so any such count has to
        /// be worked out by the caller.
        /// </summary>
        public bool Ausgewaehlt
        {
            get => GetValue<bool>(nameof(Ausgewaehlt));
            set => this["Ausgewaehlt"] = value;
        }

        public short ChargeSerienNrModus
        {
            get => GetValue<short>(nameof(ChargeSerienNrModus));
            set => this["ChargeSerienNrModus"] = value;
        }
    }
}
