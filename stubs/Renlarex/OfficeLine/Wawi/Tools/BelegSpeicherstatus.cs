// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.BelegSpeicherstatus (save state of a document;
// moved here from BelegEngine/Beleg.cs, the namespace its callers name).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum BelegSpeicherstatus
    {
        Neu = 0, Gespeichert = 1, Geparkt = 2, SpeichermodusGeparkt = Geparkt,
        // names of the reservation capture (043): a new document, a loaded one whose changes are not saved yet
        NeuNichtGespeichert = Neu, GeaendertNichtGespeichert = Gespeichert,
        // the RENROZO batches (086) list posted documents
        Gebucht = Gespeichert,
        // name of the availability (101): a document being loaded (compared with the others, so a value of its own)
        Loading = 3,
        // names of the availability (101): not saved yet; the print-posting mode (never checked)
        None = Neu,
        Buchdruck = 4,
        // names of 097: a new (not yet saved) document / one saved before and now edited
        NeuOderUnveraendert = Neu,
        Geaendert = Gespeichert
    }
}
