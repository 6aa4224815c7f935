  /*
   * Reads one stored weight value for a single article variant, chosen by client, article number
   * and variant ID. The flag picks which of two weight columns is read; the value comes back as a
   * decimal from a parameterized scalar query.
   */
  using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using Convert = System.Convert;
using belnetor.Sage100.Integration;
using Renlarex.OfficeLine.Engine.Data.SqlClient;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
    public static class ArtikelData
    {
        public static decimal GetArtikelGewicht(
                                Mandant man,
                                string artikelnummer,
                                int auspraegungId,
                                bool gewichtLme)
        {
            // Only these two fixed column names can reach the SQL text, because the caller's bool
            // picks between them. The caller's values go in as parameters, not into the string.
            var spalte = gewichtLme ? "GewichtLME" : "Gewicht";
            var cmdText = "SELECT " + spalte + "  FROM ELBELORArtikelVarianten WITH (ReadUncommitted) "
                        + "WHERE Mandant=@Mandant "
                        + "AND Artikelnummer=@Artikelnummer "
                        + "AND AuspraegungID=@AuspraegungID";
            
            var p = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId
            };
            // The anonymous object's property names match the @ placeholders, which is how the
            // values are bound.
            return man.MainDevice.ExecuteScalar<decimal>(cmdText, p);
        }
    }
}
