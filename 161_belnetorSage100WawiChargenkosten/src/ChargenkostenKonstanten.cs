/*
 * Holds the table name used for stored batch cost rows.
 */
namespace belnetor.Sage100.Wawi.Chargenkosten.Data
{
    public static class ChargenkostenKonstanten
    {

        public struct TabellenNamen
        {
            public const string ChargenKosten = "dalnoViaKosten";
        }

    }
}
