/*
 * Saves reference positions inside the caller's transaction. Each item gets the given mandant and
 * is inserted into abaKomPalReference, and the identity from SCOPE_IDENTITY becomes the Id of its
 * Chargen and Seriennummer rows. Child rows from all items are collected first and written with
 * one Execute call per table at the end. If a header insert fails, no child rows are sent.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    public static class KommBelegData
    {
        /// <summary>
        /// Manchmal braucht man die Referenzen zu den Komp Pal Positionen
        /// </summary>
        public static void SavePositionen(IDbConnection conn, IDbTransaction trans, short manId, List<KomPalPosReferenceItem> refPositionen)
        {
            var chargen = new List<object>();
            var serienNrn = new List<object>();

            foreach (KomPalPosReferenceItem per in refPositionen)
            {
                // Overwrites any mandant already on the item, so the caller's objects are changed
                // too.
                per.Mandant = manId;

                const string insert = "Insert into abaKomPalReference (Mandant, Versandeinheit, Belegjahr, StID, SourceVersandeinheit, SourceBelegjahr, SourceStID, MengeBasis) values (@Mandant, @Versandeinheit, @Belegjahr, @StID, @SourceVersandeinheit, @SourceBelegjahr, @SourceStID, @MengeBasis); select SCOPE_IDENTITY();";
                // ExecuteScalar reads the SCOPE_IDENTITY value of this insert, so cnt is the new
                // row's key, not a row count.
                var cnt = conn.ExecuteScalar<int>(insert, per, trans);
                
                foreach (PalettePosChargeItem ci in per.Chargen)
                {
                    chargen.Add(new
                    {
                        Id = cnt,
                        Charge = ci.Charge,
                        Menge = ci.Menge
                    });
                }
                
                foreach (PalettePosSerienNummerItem pr in per.Seriennummern)
                {
                    serienNrn.Add(new
                    {
                        Id = cnt,
                        SerienNr = pr.Seriennummer,
                    });
                }
            }

            // Skipped when no item had any Chargen, so no Execute runs with an empty list.
            if (chargen.Count > 0)
                conn.Execute("Insert into abaKomPalReferenceChargen (Id, Charge, Menge) values (@Id, @Charge, @Menge)", chargen, trans);

            if (serienNrn.Count > 0)
                conn.Execute("Insert into abaKomPalReferenceSerienNr (Id, SerienNr) values (@Id, @SerienNr)", serienNrn, trans);
        }
    }

}
