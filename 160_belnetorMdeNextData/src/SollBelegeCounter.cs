/*
 * A record holding a Kennzeichen text, empty by default, and a count, compared by value.
 */
#nullable disable

namespace belnetor.MdeNext.Data;

public record SollBelegeCounter
{
  string _kennzeichen = "";
  public string Kennzeichen
  {
    get => _kennzeichen;
    set => _kennzeichen = value;
  }

  int _anzahl;
  public int Anzahl
  {
    get => _anzahl;
    set => _anzahl = value;
  }
}
