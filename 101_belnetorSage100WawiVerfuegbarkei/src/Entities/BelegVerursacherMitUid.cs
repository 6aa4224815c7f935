/*
 * Extends BelegVerursacher with a string Uuid. An instance can be built as a copy of an existing
 * one, optionally through the base constructor that takes a Mandant and a document handle.
 */
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Extensions;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class BelegVerursacherMitUid : BelegVerursacher
    {
        public BelegVerursacherMitUid()
            : base()
        {
        }

        public BelegVerursacherMitUid(BelegVerursacher source)
            : this()
        {
            CopyValues(source);
        }

        /// <summary>
        /// CopyValues runs after the base constructor, so the handle, type, reference and quantity
        /// fields end up with the source's values, whatever that constructor set for them.
        /// </summary>
        public BelegVerursacherMitUid(Mandant man, int belegHandle, BelegVerursacher source)
            : base(man, belegHandle)
        {
            CopyValues(source);
        }

        public string Uuid { get; set; }

        public void CopyValues(BelegVerursacher source)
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
