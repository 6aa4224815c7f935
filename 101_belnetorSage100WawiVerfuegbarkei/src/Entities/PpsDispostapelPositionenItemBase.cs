/*
 * Holds a PPS disposition stack position copied from a loaded PpsDispostapelPositionenItem. Helper
 * properties turn its nullable fields into plain values.
 */
using System;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class PpsDispostapelPositionenItemBase
    {
        public PpsDispostapelPositionenItemBase(PpsDispostapelPositionenItem source)
        {
            ID = source.ID;
            Mandant = source.Mandant;
            Stapelkennung = source.Stapelkennung;
            Dispowoche = source.Dispowoche;
            Dispotermin = source.Dispotermin;
            Endtermin = source.Endtermin;
            // Article number and characteristic are taken through the source's Value properties
            // rather than its nullable fields.
            Artikelnummer = source.ArtikelnummerValue;
            AuspraegungID = source.AuspraegungIDValue;
            Variante = source.Variante;
            Bedarfsmenge = source.Bedarfsmenge;
            Fertigungsmenge = source.Fertigungsmenge;
        }

        /// <summary>
        /// A reference to the parent.
        /// </summary>
        public PpsDispostapelItemBase Parent
        {
            get;
            set;
        }

        public int ID
        {
            get;
            set;
        }

        public short Mandant
        {
            get;
            set;
        }

        public string Stapelkennung
        {
            get;
            set;
        }

        public int? Dispowoche
        {
            get;
            set;
        }

        public DateTime? Dispotermin
        {
            get;
            set;
        }

        public DateTime? Endtermin
        {
            get;
            set;
        }

        public DateTime EndterminValue
        {
            get
            {
                return Endtermin.ToDateTime();
            }
        }

        public string Artikelnummer
        {
            get;
            set;
        }

        public string ArtikelnummerValue
        {
            get
            {
                return ConversionHelper.ToString(Artikelnummer);
            }
        }

        public int? AuspraegungID
        {
            get;
            set;
        }

        public int AuspraegungIDValue
        {
            get
            {
                // Returns 0 when AuspraegungID is null.
                return AuspraegungID.GetValueOrDefault();
            }
        }

        public string Variante
        {
            get;
            set;
        }

        public decimal? Bedarfsmenge
        {
            get;
            set;
        }

        public decimal? Fertigungsmenge
        {
            get;
            set;
        }
    }
}
