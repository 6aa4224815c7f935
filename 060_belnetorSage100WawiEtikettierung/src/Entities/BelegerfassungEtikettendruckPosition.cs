using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
  public class BelegerfassungEtikettendruckPosition
  {
    public int DruckjobSubId { get; set; }
    public string PosNummer { get; set; }
    public string Artikelnummer { get; set; }
    public int AuspraegungId { get; set; }
    public string Matchcode { get; set; }
    public string AuspraegungText { get; set; }
    public decimal Menge { get; set; }
    public string Mengeneinheit { get; set; }
    public int Mengenart { get; set; }
    public decimal Faktor { get; set; }
    public int Anzahl { get; set; }
    public int Standardanzahl { get; set; }
    public string ChargeSerienNr { get; set; }
    public short ChargeSerienNrModus { get; set; }
    public string ChargeSerienNrModusText { get; set; }
    public DateTime Verfallsdatum { get; set; }
    public string Bericht { get; set; }
    public string Drucker { get; set; }
    /// <summary>
    /// Callers add or remove entries instead of replacing the dictionary; a clone gets its own.
    /// </summary>
    public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();
    public byte[] Timestamp { get; set; }
    public bool ReadOnly { get; set; }

    /// <summary>
    /// Shallow copy: the clone shares the Timestamp array with the original and gets its own
    /// Parameters dictionary.
    /// </summary>
    public BelegerfassungEtikettendruckPosition Clone()
    {
      var clone = (BelegerfassungEtikettendruckPosition)MemberwiseClone();
      clone.Parameters = new Dictionary<string, object>(Parameters);
      return clone;
    }
  }
}
