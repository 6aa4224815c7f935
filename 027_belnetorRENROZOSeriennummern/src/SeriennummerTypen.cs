namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Kind of the shared serial-number counter (company property 250209233): 2 running number,
    /// 4 the central placeholder mask (property 250209232).
    /// </summary>
    public enum SeriennummerTypen : short
    {
        Fortlaufend = 2,
        Platzhalter = 4
    }
}
