// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.BelegBasic.Ansprechpartnerzuordnung: the kind of contact
// assignment of a document type (key of the e-mail texts, address communication and contact assignments per document kind).
namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public enum Ansprechpartnerzuordnung
    {
        Standardansprechpartner = 0
    }
}
