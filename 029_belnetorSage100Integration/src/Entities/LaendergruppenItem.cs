/*
 * Holds one abaLaendergruppen row; a LandgruppeId of 0 marks it unsaved, and Timestamp is left out
 * of the generated writes.
 */
using System;

namespace belnetor.Sage100.Integration.Entities
{
    public class LaendergruppenItem
    {
        public int LandgruppeId { get; set; }
        public Int16? Mandant { get; set; }
        public Int32? SoftwareId { get; set; }
        public string Gruppe { get; set; }
        public string Matchcode { get; set; }
        public Byte[] Timestamp { get; set; }
    }
}
