using System;
using System.Collections.Generic;
using belnetor.Shared.Data;

namespace belnetor.Mde.Grundlagen
{
    /// <summary>
    /// Release settings for one client. The position list is never null after construction and
    /// starts empty.
    /// </summary>
    public class GrundlagenBelegfreigabe
    {
        public GrundlagenBelegfreigabe()
        {
            MdeBelegartenSollbelegPositionen = new List<MdeBelegartenFreigabeEinstellungenPositionenItem>();
        }

        public short MandantId { get; set; }

        public string MandantBezeichnung { get; set; }

        [SqlIgnoreProperty]
        public Byte[] Timestamp { get; set; }

        public IList<MdeBelegartenFreigabeEinstellungenPositionenItem> MdeBelegartenSollbelegPositionen { get; set; }
    }
}
