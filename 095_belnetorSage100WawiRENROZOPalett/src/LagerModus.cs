/*
 * Storage mode: article with Nve, article only, or Nve only.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
  public enum LagerModus : int
  {
    ArtikelNve = 0,
    Artikel = 1,
    Nve = 2
  }
  
}
