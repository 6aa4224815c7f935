/*
 * Maps integer keys to AuftragKosten entries through a plain Dictionary subclass.
 */
using System.Collections.Generic;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    public class AuftraegeKosten : Dictionary<int, AuftragKosten> { }
}
