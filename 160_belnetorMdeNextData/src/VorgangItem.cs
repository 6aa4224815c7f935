/*
 * Holds a process (Vorgang) header with its account, memo, first address and shipping fields, plus
 * an in-memory list of its positions and two computed display values.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

public class VorgangItem
{
    public int VorID { get; set; }

    public short Mandant { get; set; }

    public string Matchcode { get; set; }

    public string Empfaenger { get; set; }

    public bool GGErfuellt { get; set; }

    public string KtoMatchcode { get; set; }

    public string Memo { get; set; }

    public int? A1AdressNr { get; set; }

    public string A1Anrede { get; set; }

    public string A1Name1 { get; set; }

    public string A1Name2 { get; set; }

    public string A1Zusatz { get; set; }

    public string A1Strasse { get; set; }

    public string A1PLZ { get; set; }

    public string A1Ort { get; set; }

    public string A1Land { get; set; }

    public string Versandart { get; set; }

    public string Lieferbedingung { get; set; }

    public string Projektnummer { get; set; }

    [SqlIgnoreProperty]
    public bool ShowVorgang { get { return VorID > 0; } }

    [SqlIgnoreProperty]
    public string VorgangIdCaption { get { return $"Vorgang {VorID}"; } }

    [SqlIgnoreProperty]
    public List<VorgangPositionItem> Positionen { get; set; } = new List<VorgangPositionItem>();
}
