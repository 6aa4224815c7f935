/*
 * Describes one tracking record of a pallet change, plus the queue that collects these records
 * until TrackingEventData.Insert writes them. The constructor stamps client, user, times and
 * causer. Parse is called by Insert just before each event is written; it trims the location
 * fields to the stock effect and takes a copy of the pallet for Create events.
 */
using belnetor.RENROZO.Paletten.Data;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;

namespace belnetor.RENROZO.Paletten
{
    public class TrackingEvent
    {
        /// <summary>
        /// Set by TrackingEventData.InsertEvent from SCOPE_IDENTITY after the row is inserted, then
        /// used as the key for the pallet snapshot rows.
        /// </summary>
        [SqlIgnoreProperty]
        public int TrackingID { get; set; }
        public int Mandant { get; set; }
        public TrackingEventType EventTyp { get; set; }
        public string EventTypDetaliert { get; set; }
        public int? EventHauptId { get; set; }
        public int? EventDetailiertId { get; set; }
        public bool IstReverced { get; set; }
        public PalLagerwirkung LagerWirkung { get; set; }
        public int? QuellLagerPlatzId { get; set; }
        public int? ZielLagerPlatzId { get; set; }
        public string Benutzer { get; set; }
        public DateTime? Datum { get; set; }
        public DateTime? AppDatum { get; set; }
        public TrackingEventType? VerursacherTyp { get; set; }
        public string VerursacherTypDetaliert { get; set; }
        public long? VerursacherHauptId { get; set; }
        public string VerursacherMaschineId { get; set; }
        /// <summary>
        /// Written to separate tracking tables through PalettenParametersContainer.FromPalette, not
        /// as a column of this row.
        /// </summary>
        [SqlIgnoreProperty]
        public PaletteItem Palette { get; set; }

        public TrackingEvent()
        {

        }

        public TrackingEvent(short manId, DateTime appDatum, string benutzer,
            TrackingEventType? verursacherTyp = null,
            string verursacherTypDetaliert = null,
            long? verursacherId = null,
            string verursacherMaschineId = null)
        {
            this.Mandant = manId;
            this.VerursacherTyp = verursacherTyp;
            this.VerursacherTypDetaliert = verursacherTypDetaliert;
            this.VerursacherHauptId = verursacherId;
            this.VerursacherMaschineId = verursacherMaschineId;
            this.AppDatum = appDatum;
            this.Benutzer = benutzer;
            // Datum is the local wall-clock time of creation, while AppDatum is the application
            // date passed in.
            this.Datum = DateTime.Now;
        }

        public virtual void Parse()
        {
            // A removal keeps only its source location and an addition only its target. For
            // example, an Entnahme from location 12 to 30 is stored with source 12 and no target.
            if (LagerWirkung == PalLagerwirkung.Entnahme)
                ZielLagerPlatzId = null;

            if (LagerWirkung == PalLagerwirkung.Zugang)
                QuellLagerPlatzId = null;

            //bei Create Event die Palette clonen
            if (EventTyp == TrackingEventType.Create)
            {
                // Replaces the reference with a Clone(false) result, so the stored snapshot is
                // taken when Parse runs at insert time, not when the event was queued.
                Palette = Palette.Clone(false);
            }
        }
    }

    public class TrackingQueue : Queue<TrackingEvent>
    {
        public TrackingEventType VerursacherTyp { get; set; }
        public string VerursacherTypDetaliert { get; set; }
        public long VerursacherId { get; set; }
        public string MachineId { get; set; }
    }
}
