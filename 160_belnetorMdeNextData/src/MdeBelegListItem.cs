/*
 * Holds one document list entry: tenant, session and machine keys, five free text fields,
 * reference ids, position count, status and message, plus two colour values that never read back
 * blank.
 */
namespace belnetor.MdeNext.Data
{
  public class MdeBelegListItem
  {

    public short Mandant { get; set; }
    public int SessionID { get; set; }
    public string MachineID { get; set; } = "";

    public long MdeBelID { get; set; }
    public string Feld1 { get; set; }
    public string Feld2 { get; set; }
    public string Feld3 { get; set; }
    public string Feld4 { get; set; }
    public string Feld5 { get; set; }

    public int ReferenzBelID { get; set; }
    public int ReferenzVorID { get; set; }
    public int AnzahlPositionen { get; set; }
    public string InBearbeitung { get; set; }
    public BelegStatus BelegStatus { get; set; }
    public string Meldung { get; set; }
    /// <summary>
    /// The getter replaces a null, empty or whitespace value with "Transparent" and stores the raw
    /// value unchanged; FarbeIdHexSecond below works the same way.
    /// </summary>
    string _farbeIdHex;
    public string FarbeIdHex
    {
      get
      {
        if (string.IsNullOrWhiteSpace(_farbeIdHex))
          return "Transparent";
        return _farbeIdHex;
      }
      set
      {
        _farbeIdHex = value;
      }
    }
    string _farbeIdHexSecond;
    public string FarbeIdHexSecond
    {
      get
      {
        if (string.IsNullOrWhiteSpace(_farbeIdHexSecond))
          return "Transparent";
        return _farbeIdHexSecond;
      }
      set
      {
        _farbeIdHexSecond = value;
      }
    }

  }
}
