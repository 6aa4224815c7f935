/*
 * Extends BelegPositionVerursacher with a string Uuid. The copy constructor fills a new instance
 * from an existing one through CopyValues.
 */
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Integration.Extensions;
using Renlarex.OfficeLine.Wawi.Lager;


namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class BelegPositionVerursacherMitUid : BelegPositionVerursacher
    {
        public BelegPositionVerursacherMitUid()
            : base()
        {
        }

        public BelegPositionVerursacherMitUid(BelegPositionVerursacher source)
            : this()
        {
            CopyValues(source);
        }

        public string Uuid { get; set; }

        /// <summary>
        /// Copies the Bag entries only when the source has a non-empty bag, then the type, handle,
        /// reference and base-quantity fields. Uuid is not copied and stays null in a copy.
        /// </summary>
        public void CopyValues(BelegPositionVerursacher source)
        {
            if (source.Bag != null && source.Bag.Empty() == false)
            {
                source.Bag.CopyTo(base.Bag);
            }
            base.VerursacherTyp = source.VerursacherTyp;
            base.VerursacherHandle = source.VerursacherHandle;
            base.VerursacherSubHandle = source.VerursacherSubHandle;
            base.ReferenzHandle = source.ReferenzHandle;
            base.ReferenzSubHandle = source.ReferenzSubHandle;
            base.MengeBasis = source.MengeBasis;
        }

    }
}
