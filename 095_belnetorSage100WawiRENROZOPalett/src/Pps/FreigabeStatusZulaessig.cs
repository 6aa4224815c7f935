namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Pps
{
  /// <summary>
  /// The enum is short-backed with explicit values, so casts to and from short stay fixed.
  /// </summary>
  public enum FreigabeStatusZulaessig : short
  {
    All = 0,                      // alles
    Freigegeben = 1,              // Freigegeben
    FreigegebenSonderfreigabe = 2 // freigegeben und Sonderfreigabe
  }
}
