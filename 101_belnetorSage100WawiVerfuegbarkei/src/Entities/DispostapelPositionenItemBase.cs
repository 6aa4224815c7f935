/*
 * Holds one disposition stack position, either loaded from a DispostapelPositionenItem or started
 * from a document position under a parent stack. The Value properties give non-nullable reads.
 */
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class DispostapelPositionenItemBase
    {
        /// <summary>
        /// Copies the quantities and the date from the entity; Parent stays null on this path.
        /// </summary>
        public DispostapelPositionenItemBase(DispostapelPositionenItem source)
        {
            Stapelkennung = source.Stapelkennung;
            Artikelnummer = source.ArtikelnummerValue;
            AuspraegungID = source.AuspraegungIDValue;
            Menge = source.Menge;
            MengeBedarf = source.MengeBedarf;
            MengeBasis = source.MengeBasis;
            MengeBasisBedarf = source.MengeBasisBedarf;
            Liefertermin = source.Liefertermin;
        }

        /// <summary>
        /// Only the key, article and Auspraegung are taken from the document position; all
        /// quantities and Liefertermin stay null until they are set.
        /// </summary>
        public DispostapelPositionenItemBase(DispostapelItemBase parent, string stapelkennung, BelegPosition belPos)
        {
            Parent = parent;
            Stapelkennung = stapelkennung;
            Artikelnummer = belPos.Artikelnummer;
            AuspraegungID = belPos.AuspraegungsHandle;

        }

        public DispostapelItemBase Parent { get; set; }
        public string Stapelkennung {get;set;}
        public string Artikelnummer { get; set; }
        public string ArtikelnummerValue { get { return ConversionHelper.ToString(Artikelnummer); } }
        public int? AuspraegungID { get; set; }
        /// <summary>
        /// Reads as 0 when AuspraegungID is null.
        /// </summary>
        public int AuspraegungIDValue { get { return AuspraegungID.GetValueOrDefault(); } }
        public decimal? Menge { get; set; }
        public decimal? MengeBedarf { get; set; }
        public decimal? MengeBasis { get; set; }
        public decimal? MengeBasisBedarf { get; set; }
        public DateTime? Liefertermin { get; set; }

        /// <summary>
        /// A null Liefertermin reads as DateTime.MinValue.
        /// </summary>
        public DateTime LieferterminValue { get { return Liefertermin.GetValueOrDefault(); } }
    }
}
