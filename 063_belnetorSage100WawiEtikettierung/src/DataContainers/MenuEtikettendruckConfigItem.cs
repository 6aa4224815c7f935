/*
 * Holds one line of a menu-driven label job as keyed values: job and connection ids, item and
 * account identity, factor and label counts, report and printer, and batch or serial data with
 * expiry. It has the same kind of job, count, report and printer fields as the document position
 * item. Its batch fields are named ChargeSeriennummer rather than ChargeSerienNr, though, so
 * copying between the two means mapping names.
 */
using System;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class MenuEtikettendruckConfigItem : DataContainer
    {
        public MenuEtikettendruckConfigItem()
        {
        }
        
        public MenuEtikettendruckConfigItem(IDataContainerElement dc) : base(dc)
        {
        }

        public short Mandant
        {
            get => GetValue<short>(nameof(Mandant));
            set => this["Mandant"] = value;
        }

        public int ConnId
        {
            get => GetValue<int>(nameof(ConnId));
            set => this["ConnId"] = value;
        }
        
        /// <summary>
        /// DruckjobId and DruckjobSubId are separate int keys; the class derives neither from the
        /// other.
        /// </summary>
        public int DruckjobId
        {
            get => GetValue<int>(nameof(DruckjobId));
            set => this["DruckjobId"] = value;
        }
        
        public int DruckjobSubId
        {
            get => GetValue<int>(nameof(DruckjobSubId));
            set => this["DruckjobSubId"] = value;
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
        /// Kto and KtoMatchcode are plain strings with no lookup here.
        /// </summary>
        public string Kto
        {
            get => GetValue<string>(nameof(Kto));
            set => this["Kto"] = value;
        }
        
        public string KtoMatchcode
        {
            get => GetValue<string>(nameof(KtoMatchcode));
            set => this["KtoMatchcode"] = value;
        }
        
        public decimal Faktor
        {
            get => GetValue<decimal>(nameof(Faktor));
            set => this["Faktor"] = value;
        }
        
        /// <summary>
        /// Anzahl and Standardanzahl are held apart, and this class computes neither of them from
        /// Faktor.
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
        /// <summary>
        /// Id is its own key, distinct from DruckjobId and DruckjobSubId.
        /// </summary>
        public int Id
        {
            get => GetValue<int>(nameof(Id));
            set => this["Id"] = value;
        }

        public string ChargeSeriennummer
        {
            get => GetValue<string>(nameof(ChargeSeriennummer));
            set => this["ChargeSeriennummer"] = value;
        }

        /// <summary>
        /// The mode is a short and its text a separate string, so they match only when a caller
        /// sets both.
        /// </summary>
        public short ChargeSeriennummerModus
        {
            get => GetValue<short>(nameof(ChargeSeriennummerModus));
            set => this["ChargeSeriennummerModus"] = value;
        }

        public string ChargeSeriennummerModusText
        {
            get => GetValue<string>(nameof(ChargeSeriennummerModusText));
            set => this["ChargeSeriennummerModusText"] = value;
        }

        /// <summary>
        /// DateTime is a value type, so reading it never gives null; what an absent key yields
        /// depends on GetValue in DataContainer.
        /// </summary>
        public DateTime Verfallsdatum
        {
            get => GetValue<DateTime>(nameof(Verfallsdatum));
            set => this["Verfallsdatum"] = value;
        }
    }
}
