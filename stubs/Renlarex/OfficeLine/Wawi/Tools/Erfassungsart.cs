// Stand-in for the Renlarex host: Erfassungsart (Renlarex.OfficeLine.Wawi.Tools).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum Erfassungsart
    {
        Verkauf = 4000,
        Einkauf = 4100,
        VK = Verkauf,
        EK = Einkauf,
        Bestellung = Einkauf,
        /// <summary>Filed order (purchase documents, 052).</summary>
        AblageBestellung = Einkauf,
        eaLieferscheinVK = Verkauf,
        ErfBelegVK = Verkauf,
        Einkaufsbeleg = Einkauf,
        /// <summary>Invoice capture (a sales invoice run).</summary>
        Rechnung = 4200,
        KHKVK = Verkauf,
        KHKEK = Einkauf,
        // Framework-contract confirmations (036) are documents of the sales/purchase tables.
        RahmenauftragsbestaetigungVK = Verkauf,
        RahmenauftragsbestaetigungEK = Einkauf,
        // names of the Wawi extension (169): incoming = purchase, outgoing = sales, none
        Eink = Einkauf,
        Ausg = Verkauf,
        Keine = 0,
        // name of the MDE release (075): production has no sales/purchase kind
        keine = Keine,
        // quick goods receipt of the production order interface (173): a purchase document
        Schnelleinbuchung = Einkauf,
        // names of the quick article entry (139): no kind, sales pre-invoicing capture, purchase order capture
        Undefined = Keine,
        VerkaufsBelegVorfaktura = Verkauf,
        EinkaufsBelegBestellung = Einkauf,
        // batch costs (050): goods receipts are purchase documents, delivery notes sales documents
        WE = Einkauf,
        Wareneingangsbeleg = Einkauf,
        Lieferschein = Verkauf,
        InternerLieferschein = Verkauf,
        // account-article rules (056): supplier documents are purchase, customer documents sales documents
        Lieferantenbeleg = Einkauf,
        Kundenbeleg = Verkauf,
        // the sales captures the reservations (043) name
        Auftrag = Verkauf,
        Angebot = Verkauf,
        AbfAuftrag = Verkauf,
        // names of the pallet code (095): sales and purchase captures, delivery (sales) and receipt (purchase),
        // and a sales document taken over from picking
        VerkaufAbf = Verkauf,
        EinkaufAbf = Einkauf,
        Eingangslieferungen = Einkauf,
        Delivery = Verkauf,
        Receipt = Einkauf,
        // name of the document import (121, as AwsArt): a purchase delivery
        Einkaufslieferung = Einkauf,
        VKUeberlieferung = 4010,
        // additional costs (108): names of the purchase/sales capture and invoicing, none
        SA_Einkauf = Einkauf,
        EKErfassung = Einkauf,
        EK_Beleg = Einkauf,
        BelegErfassungEK = Einkauf,
        BelegErfassungVK = Verkauf,
        EKFaktura = Einkauf,
        VKFaktura = Verkauf,
        Unbekannt = Keine,
        // stock movements of other parties' goods (consumption / receipt)
        Fremdverbrauch = 4300,
        Fremdwareneingang = 4400,
        // names of the MDE back end (074): purchase requisition / order side, sales delivery side, sales order document
        ERFASSUNGSART_EINKAUF_BESTELLANFORDERUNG = Einkauf,
        ERFASSUNGSART_VERKAUF_AUSLIEFERUNG = Verkauf,
        VKBestellungBeleg = Verkauf,
        AuftragVerkauf = Verkauf,
        AuftragEinkauf = Einkauf,
        eaKAufErfassung = Einkauf,
        // extended print (054): sales documents and orders are sales captures; the banking documents are a capture of their own
        VKBeleg = Verkauf,
        BANOpShDokumente = 4500,
        // names of the RENROZO batches (086): the purchase capture by its number, a new order-related purchase order
        e4100 = Einkauf,
        BestellungAuftragsbezogenNeu = Einkauf,
        // name of the RENROZO macros (098): a purchase delivery note
        Erfassungsart_Lieferschein_Einkauf = Einkauf,
        // name of the conditions' RealTimeData (069): a customer invoice is a sales capture
        LiteraDebitorenRechnung = Verkauf,
        // name of the labels' RealTimeData (063): a sales document
        VK_Beleg = Verkauf,
        // names of the availability check (101): pre-orders become sales documents; orders loaded for capacity booking
        Wawi = Verkauf,
        KapaVormerkung = Verkauf,
        // the order confirmation of the sales entry (128 checks holidays only for it)
        Auftragsbestaetigung = 4020,
        // names of the MDE pallets (078): goods receipt and ordering are purchase, delivery and customer sales captures
        Wareneingang = Einkauf,
        Bestellen = Einkauf,
        Lieferung = Verkauf,
        Kunde = Verkauf,
        // names of the MDE release (015); PPS_Fertigungsauftrag: a production order as source of MDE documents
        AuftragserfassungVK = Verkauf,
        Vertrieb = Verkauf,
        Beschaffung = Einkauf,
        BestellerfassungEK = Einkauf,
        EK_Bestellung = Einkauf,
        ErfVonBeschaffung = Einkauf,
        Lieferant = Einkauf,
        PPS_Fertigungsauftrag = 4600,
        // names of the MDE build engines (015): a purchase document, the invoicing capture
        EinkaufBeleg = Einkauf,
        Faktura = Rechnung,
        // names of the pallet module (019): sales/purchase area and goods issue/receipt books are the sales/purchase
        // captures; a parts-list line and a document as the object a pallet position refers to are kinds of their own
        VK_Bereich = Verkauf,
        EK_Bereich = Einkauf,
        Warenausgangsbuch = Verkauf,
        Wareneingangsbuch = Einkauf,
        Stueckliste = 4700,
        Beleg = 4800,
        // old interop name of the MDE release (015): a sales delivery note (abfAuftrag is AbfAuftrag)
        abfLieferschein = Verkauf,
        // name of the pallet containers (019): a document just being created has no capture kind yet
        Any = Keine,
        // the entry of a sales credit note and of a purchase invoice correction (097)
        GutschriftErfassen = 4900,
        RechnungskorrekturEK = 4910
    }
}
