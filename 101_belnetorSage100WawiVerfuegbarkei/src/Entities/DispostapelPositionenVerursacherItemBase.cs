/*
 * Holds a causing-position record of a disposition stack position: the base quantity, the causing
 * position's ID and UUID, and a reference ID. One constructor copies a loaded item, and the other
 * two link the record to a plain or a PPS stack position.
 */
using Renlarex.OfficeLine.Data.Entities.Main;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class DispostapelPositionenVerursacherItemBase
    {
        /// <summary>
        /// Copies only the quantity and the two IDs; both parents and the UUID stay null.
        /// </summary>
        public DispostapelPositionenVerursacherItemBase(DispostapelPositionenVerursacherItem source)
        {
            MengeBasis = source.MengeBasis;
            VerursacherID = source.VerursacherID;
            ReferenzID = source.ReferenzID;
        }

        /// <summary>
        /// Sets only Parent, so ParentPps stays null, and MengeBasis stays null until it is
        /// assigned.
        /// </summary>
        public DispostapelPositionenVerursacherItemBase(DispostapelPositionenItemBase parent, int belPosId, int vorPosId, string belPosUuid)
        {
            Parent = parent;
            VerursacherID = belPosId;
            ReferenzID = vorPosId;
            VerursacherUuid = belPosUuid;
        }

        /// <summary>
        /// Mirrors the previous constructor for PPS positions: ParentPps is set and Parent stays
        /// null.
        /// </summary>
        public DispostapelPositionenVerursacherItemBase(PpsDispostapelPositionenItemBase parent, int belPosId, int vorPosId, string belPosUuid)
        {
            ParentPps = parent;
            VerursacherID = belPosId;
            ReferenzID = vorPosId;
            VerursacherUuid = belPosUuid;
        }

        /// <summary>
        /// A reference to the parent.
        /// </summary>
        public DispostapelPositionenItemBase Parent
        {
            get;
            set;
        }

        /// <summary>
        /// A reference to the PPS parent.
        /// </summary>
        public PpsDispostapelPositionenItemBase ParentPps
        {
            get;
            set;
        }

        public string VerursacherUuid
        {
            get;
            set;
        }

        public decimal? MengeBasis
        {
            get;
            set;
        }

        public decimal MengeBasisValue
        {
            get
            {
                // Yields 0 when MengeBasis is null.
                return MengeBasis.GetValueOrDefault();
            }
        }

        public int VerursacherID
        {
            get;
            set;
        }

        public int? ReferenzID
        {
            get;
            set;
        }
    }
}
