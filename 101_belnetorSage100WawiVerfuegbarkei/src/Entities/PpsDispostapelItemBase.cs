/*
 * Holds the header fields of a PPS disposition stack, filled from a loaded PpsDispostapelItem in
 * the constructor. Every property can still be set afterwards.
 */
using System;

using Renlarex.OfficeLine.Data.Entities.Main;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class PpsDispostapelItemBase
    {
        public PpsDispostapelItemBase(PpsDispostapelItem source)
        {
            Mandant = source.Mandant;
            Stapelkennung = source.Stapelkennung;
            Dispowoche = source.Dispowoche;
            Dispotermin = source.Dispotermin;
            Terminierung = source.Terminierung;
            MindestmengeCheck = source.MindestmengeCheck;
            Timestamp = source.Timestamp;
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

        public short? Terminierung
        {
            get;
            set;
        }

        public bool MindestmengeCheck
        {
            get;
            set;
        }

        /// <summary>
        /// Assigned from the source item as is, so this is the same array instance the source
        /// returns.
        /// </summary>
        public byte[] Timestamp
        {
            get;
            set;
        }
    }
}
