/*
 * Tracking event that derives its type and ids from whichever warehouse booking, production
 * feedback or sales document objects are attached before Parse runs. Parse handles the sources in
 * a fixed order, so a later source overrides an earlier one: a document beats a feedback, and a
 * feedback beats a warehouse booking. The event date is today's date without time.
 */
using System;
using belnetor.RENROZO.Paletten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using BelegErfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public class TrackingEventContainer : TrackingEvent
    {
        public LagerplatzBuchung Lagerbuchung { get; set; }
        public Rueckmeldung Rueckmeldung { get; internal set; }
        public Beleg Beleg { get; set; }
        public BelegPosition BelegPos { get; set; }
        public BelegStueckliste BelegPosStck { get; set; }
        public TrackingEventContainer(Mandant man, string mitarbeiternummer, TrackingEventType? verursacherTyp, string verursacherTypDetaliert, long? verursacherId, string verursacherMaschineId) : base(man.Id, DateTime.Now.Date, mitarbeiternummer, verursacherTyp, verursacherTypDetaliert, verursacherId, verursacherMaschineId)
        {
        }

        public override void Parse()
        {
            base.Parse();
            if (Lagerbuchung != null)
            {
                EventTyp = TrackingEventType.Lager;
                EventDetailiertId = Lagerbuchung.BuchungsHandle;
                EventTypDetaliert = Lagerbuchung.Bewegungsart;
                // EventHauptId is taken from the booking only when the belnetorLagerJobID property
                // exists; otherwise it is left as it was.
                if (Lagerbuchung.GarritixProperties.ExistParameter("belnetorLagerJobID"))
                    EventHauptId = Lagerbuchung.GarritixProperties.IntegerValues["belnetorLagerJobID"];
            }

            if (Rueckmeldung != null)
            {
                EventTyp = TrackingEventType.Fertigung;
                EventHauptId = Rueckmeldung.BelegHandle;
                EventDetailiertId = Rueckmeldung.RueckmeldungsHandle;
                EventTypDetaliert = Rueckmeldung.RueckmeldungTyp.ToString();
            }

            // A BOM line sets its position, and the position then replaces Beleg with its parent,
            // so the most detailed attached object decides the document.
            if (BelegPosStck != null)
            {
                BelegPos = BelegPosStck.Parent;
            }

            if (BelegPos != null)
            {
                Beleg = BelegPos.Parent;
                EventDetailiertId = BelegPos.Handle;
            }

            if (Beleg != null)
            {
                // Example: a VKUeberlieferung document gives VkKomiAbg, and any other
                // Erfassungsart gives Beleg.
                EventTyp = Beleg.Erfassungsart == BelegErfassungsart.VKUeberlieferung
                    ? TrackingEventType.VkKomiAbg
                    : TrackingEventType.Beleg;
                EventHauptId = Beleg.Handle;
                // With only a document attached, the detail id is reset to 0, which also discards
                // one set by a booking or feedback.
                if (BelegPos == null)
                    EventDetailiertId = 0;
                EventTypDetaliert = Beleg.Kennzeichen;
            }
        }
    }
}
