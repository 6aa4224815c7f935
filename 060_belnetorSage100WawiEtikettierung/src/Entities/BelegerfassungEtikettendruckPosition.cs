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
    /// Get-only, so each object keeps one dictionary for its lifetime; callers add or remove
    /// entries instead of replacing it.
    /// </summary>
    public Dictionary<string, object> Parameters { get; } = new Dictionary<string, object>();
    public byte[] Timestamp { get; set; }
    public bool ReadOnly { get; set; }

    /// <summary>
    /// Shallow copy: the clone shares the Parameters dictionary and the Timestamp array with the
    /// original, so changing either one shows up in both.
    /// </summary>
    public BelegerfassungEtikettendruckPosition Clone()
    {
      return (BelegerfassungEtikettendruckPosition)MemberwiseClone();
    }
  }
}
