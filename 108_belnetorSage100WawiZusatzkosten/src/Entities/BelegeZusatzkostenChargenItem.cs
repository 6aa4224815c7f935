/*
 * Plain mutable data holder with no logic of its own. For one position and batch it groups the
 * entry type, mandant, article and variant, the document id, the quantities, a batch factor, and
 * the cost type with its amounts per position and per batch.
 */
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class BelegeZusatzkostenChargenItem
{
    public Erfassungsart Erfassungsart { get; set; }

    public short Mandant { get; set; }

    public string Artikelnummer { get; set; }

    public int AuspraegungID { get; set; }

    public string Charge { get; set; }

    public int BelID { get; set; }     // Beleg ID/Handle

    public decimal PosMengeBasis { get; set; }

    public decimal MengeCharge { get; set; }

    public decimal FaktorChargenmenge { get; set; }

    public string Kostenart { get; set; }

    public string KostenartBezeichnung { get; set; }

    public decimal KostenBetragEwPos { get; set; }

    public decimal KostenBetragEwCharge { get; set; }

}
