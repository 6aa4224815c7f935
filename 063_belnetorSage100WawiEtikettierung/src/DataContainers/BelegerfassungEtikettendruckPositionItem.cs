/*
 * Holds one print position as a keyed container: item identity, quantities, batch or serial data,
 * expiry, and the report and printer to use. Getters read with GetValue under nameof of the
 * property, and setters write the same text as a string literal through the indexer. Renaming a
 * property therefore changes the read key but not the written key unless both are edited.
 */
using System;
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Core.DataContainers;
// ReSharper disable InconsistentNaming

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class BelegerfassungEtikettendruckPositionItem : DataContainer
    {
        public BelegerfassungEtikettendruckPositionItem()
        {
        }
        
        public BelegerfassungEtikettendruckPositionItem(IDataContainerElement dc) : base(dc)
        {
        }

        public string UserName
        {
            get => GetValue<string>(nameof(UserName));
            set => this["UserName"] = value;
        }
        
        public string PosNummer
        {
            get => GetValue<string>(nameof(PosNummer));
            set => this["PosNummer"] = value;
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
        
        public string AuspraegungText
        {
            get => GetValue<string>(nameof(AuspraegungText));
            set => this["AuspraegungText"] = value;
        }
        
        /// <summary>
        /// Held as decimal here, whereas the menu containers for batches and variants type their
        /// Menge as int.
        /// </summary>
        public decimal Menge
        {
            get => GetValue<decimal>(nameof(Menge));
            set => this["Menge"] = value;
        }
        
        public string Mengeneinheit
        {
            get => GetValue<string>(nameof(Mengeneinheit));
            set => this["Mengeneinheit"] = value;
        }
        
        public int Mengenart
        {
            get => GetValue<int>(nameof(Mengenart));
            set => this["Mengenart"] = value;
        }
        
        /// <summary>
        /// Decimal like Menge; no code here combines it with Menge or Anzahl, so any such
        /// arithmetic happens in the callers.
        /// </summary>
        public decimal Faktor
        {
            get => GetValue<decimal>(nameof(Faktor));
            set => this["Faktor"] = value;
        }
        
        /// <summary>
        /// Anzahl and Standardanzahl are separate int keys; nothing in this class copies the
        /// default into Anzahl.
        /// </summary>
        public int Anzahl
        {
            get => GetValue<int>(nameof(Anzahl));
            set => this["Anzahl"] = value;
        }
        
        public int Standardanzahl
        {
            get => GetValue<int>(nameof(Standardanzahl));
            set => this["Standardanzahl"] = value;
        }
        
        public string ChargeSerienNr
        {
            get => GetValue<string>(nameof(ChargeSerienNr));
            set => this["ChargeSerienNr"] = value;
        }
        
        /// <summary>
        /// The mode is kept as a short next to its text form in ChargeSerienNrModusText. The two
        /// are set independently, so they agree only if the caller writes both.
        /// </summary>
        public short ChargeSerienNrModus
        {
            get => GetValue<short>(nameof(ChargeSerienNrModus));
            set => this["ChargeSerienNrModus"] = value;
        }
        
        public string ChargeSerienNrModusText
        {
            get => GetValue<string>(nameof(ChargeSerienNrModusText));
            set => this["ChargeSerienNrModusText"] = value;
        }
       
        /// <summary>
        /// DateTime is a value type, so an unset entry cannot come back as null here; what GetValue
        /// yields for a missing key is decided in DataContainer.
        /// </summary>
        public DateTime Verfallsdatum
        {
            get => GetValue<DateTime>(nameof(Verfallsdatum));
            set => this["Verfallsdatum"] = value;
        }
        
        public int DruckjobSubId
        {
            get => GetValue<int>(nameof(DruckjobSubId));
            set => this["DruckjobSubId"] = value;
        }
        
        public string Bericht
        {
            get => GetValue<string>(nameof(Bericht));
            set => this["Bericht"] = value;
        }
        
        public string Drucker
        {
            get => GetValue<string>(nameof(Drucker));
            set => this["Drucker"] = value;
        }
    }
}
