/*
 * Recalculates lot costs in the database with set-based SQL statements run on the client's main
 * device. RecalculateChargenpreisEinkauf rewrites the purchase cost fields of non-manual lots in
 * ELBELORChargen from their booked purchase lines, additional costs and manual cost entries, and
 * can be narrowed by a document filter. UpdateChargenVerweiseVerkauf carries the lot field
 * USER_PreisVK into sales lines as a quantity-weighted average and recomputes their gross profit.
 * Both public methods return the number of affected rows, and every statement logs an exception
 * before rethrowing it.
 */
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Helper;
using belnetor.Sage100.Wawi.Chargenkosten.Properties;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
  public static class BelegKostenData
  {
    #region UpdateChargenVerweiseVerkauf

    /// <summary>
    /// Aktualisiert in den Verkaufspositionen das Feld MittlererEK über alle verbuchten Chargen.
    /// </summary>
    public static int UpdateChargenVerweiseVerkauf(Mandant man, IEnumerable<ChargenKostenItem> listKosten)
    {
      // Sums the affected row counts of all items, so an empty list returns 0.
      int rc = 0;

      // Each item runs its own UPDATE. An exception for one item ends the loop and reaches the
      // caller.
      foreach (ChargenKostenItem kosten in listKosten)
      {
        rc += UpdateChargenVerweiseVerkauf(man, kosten);
      }

      return rc;
    }

    /// <summary>
    /// Runs one UPDATE for a single lot and returns how many sales lines it changed.
    /// </summary>
    private static int UpdateChargenVerweiseVerkauf(Mandant man, ChargenKostenItem chargeKosten)
    {
      try
      {
        // The CTE averages over all lots booked on a matching line, not only the given lot. For
        // example, 2 units of a lot priced 10 and 3 units of a lot priced 20 give (20 + 60) / 5 =
        // 16. Lots without a price count as 0. Rows with zero quantity are dropped and HAVING
        // rejects a zero sum, so the division never divides by zero. With GesamtpreisInternEW 100
        // and MengeBasis 5, Roherloes becomes 100 - 16 * 5 = 20.
        const string commandText = @"
;WITH chargenKosten(Mandant, BelPosID, MittlererEK) AS 
( 
  SELECT p.Mandant, p.BelPosID
    , SUM(pc.Menge * ISNULL(c.USER_PreisVK, 0)) / SUM(pc.Menge) AS MittlererEK  
  FROM KHKVKBelegePositionen p  
  INNER JOIN KHKVKBelegePositionenChargen pc    
    ON p.mandant = pc.Mandant AND p.BelPosID = pc.BelPosID  
  INNER JOIN ELBELORChargen c    
    ON p.Mandant = c.Mandant AND p.Artikelnummer = c.Artikel AND p.AuspraegungID = c.AuspraegungID AND pc.Charge = c.Charge  
  WHERE p.Mandant = @Mandant    
    AND p.BelPosID IN (SELECT BelPosID                         
                         FROM vwdalnoViaKostenVK                        
                         WHERE Mandant = p.Mandant AND Artikelnummer = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge )    
    AND ISNULL(pc.Menge, 0) <> 0   
  GROUP BY p.Mandant, p.BelPosID  
  HAVING SUM(pc.Menge) <> 0
)
UPDATE KHKVKBelegePositionen
SET MittlererEK = chargenKosten.MittlererEK
, Roherloes = GesamtpreisInternEW - (chargenKosten.MittlererEK * MengeBasis)
FROM KHKVKBelegePositionen
INNER JOIN chargenKosten 
 ON KHKVKBelegePositionen.Mandant = chargenKosten.Mandant AND KHKVKBelegePositionen.BelPosID = chargenKosten.BelPosID
WHERE KHKVKBelegePositionen.MittlererEK != chargenKosten.MittlererEK";
        
        // The lot is identified by item, variant and lot number; only sales lines listed for that
        // lot in vwdalnoViaKostenVK are recalculated.
        var param = new
        {
          Mandant = (short)man.Id,
          chargeKosten.Artikel,
          chargeKosten.AuspraegungId,
          chargeKosten.Charge
        };

        // The final WHERE skips lines whose MittlererEK already matches, so the count includes
        // only lines that really changed.
        var rc = man.MainDevice.Execute(commandText, param);

        return rc;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        // A bare throw rethrows the original exception with its stack trace after it has been
        // logged.
        throw;
      }
    }
    #endregion

    #region RecalculateChargenpreisEinkauf

    /// <summary>
    /// Recomputes USER_EK, USER_Zusatzkosten and the manual cost fields for lots that are not
    /// flagged as manually costed, and returns the number of lots updated.
    /// </summary>
    public static int RecalculateChargenpreisEinkauf(Mandant man, RecalcOptions recalcOptions)
    {
      // Both arguments are checked before any SQL is built, so null input fails with
      // ArgumentNullException instead of a database error.
      if (man == null)
        throw new ArgumentNullException("man");

      if (recalcOptions == null)
        throw new ArgumentNullException("recalcOptions");

      try
      {
        TraceLog.LogVerbose(Resources.StatusUpdatePreiseEkChargen);

        // The filter clause for purchase documents comes from the options. It is spliced into the
        // WHERE of the innermost aggregation, so it narrows which purchase lines feed the sums,
        // not which lots may be updated.
        string abfBelegart = recalcOptions.ToFilterClauseAbf(Erfassungsart.Einkauf, null);

        // The statement is assembled in pieces because the optional filter must sit inside the
        // nested query, before its GROUP BY.
        string commandText = "";
        commandText += @"UPDATE ELBELORChargen SET ";
        // USER_EK is the lot's purchase price plus the larger of the two per-unit additional cost
        // figures, delivered or invoiced. For example, USER_PreisEK 12 with 1.5 delivered and 2
        // invoiced gives USER_EK 14 and USER_Zusatzkosten 2. A manual amount of zero is stored as
        // NULL. USER_IstKostenGeaendert is set to -1 on every row that is touched.
        commandText += @"USER_IstKostenGeaendert = -1 , USER_EK =  ISNULL(tChargenPreis2.USER_PreisEK, 0) 
   + CASE 
          WHEN ISNULL(tChargenPreis2.ZusatzkostenBetragGeliefert, 0) > ISNULL(tChargenPreis2.ZusatzkostenBetragBerechnet, 0)
          THEN ISNULL(tChargenPreis2.ZusatzkostenBetragGeliefert, 0)
          ELSE ISNULL(tChargenPreis2.ZusatzkostenBetragBerechnet, 0)
     END 

 , USER_Zusatzkosten =  
   CASE 
          WHEN ISNULL(tChargenPreis2.ZusatzkostenBetragGeliefert, 0) > ISNULL(tChargenPreis2.ZusatzkostenBetragBerechnet, 0)
          THEN ISNULL(tChargenPreis2.ZusatzkostenBetragGeliefert, 0)
          ELSE ISNULL(tChargenPreis2.ZusatzkostenBetragBerechnet, 0)
   END 

 , USER_KostenManuell =  
   CASE
          WHEN (ISNULL(tChargenPreis2.ChargenKostenManuellPreis, 0) <> 0)
          THEN tChargenPreis2.ChargenKostenManuellPreis
          ELSE NULL
   END

 , USER_KostenManuellGesamt = 
   CASE
          WHEN (ISNULL(tChargenPreis2.ChargenKostenManuellGesamt, 0) <> 0)
          THEN tChargenPreis2.ChargenKostenManuellGesamt
          ELSE NULL
   END";

        // The inner query sums, per lot, the quantity and internal amount of its purchase lines.
        // Each is weighted by the document type's delivered or invoiced factor times its effect
        // sign. Prices and per-unit additional costs are then derived as sum divided by quantity,
        // falling back to 0 when the quantity sum is 0. Additional costs are joined through the
        // predecessor position, so every line that shares that VorPosID receives them. The manual
        // per-unit price divides the manual total by the invoiced quantity when that is larger and
        // positive, and by the delivered quantity otherwise. For example, 50 over 10 delivered and
        // 8 invoiced gives 5.
        commandText += @" FROM ELBELORChargen
INNER JOIN (
 SELECT tChargenPreis.Mandant, tChargenPreis.abaArtikelCharge, tChargenPreis.USER_PreisEK
 
 , PreisA = CASE 
     WHEN tChargenPreis.PreisBerechnet > tChargenPreis.GesamtPreisGeliefert
     THEN tChargenPreis.PreisBerechnet
     ELSE tChargenPreis.PreisGeliefert
  END
 , PreisB = CASE 
     WHEN (tChargenPreis.GesamtPreisBerechnet > 0) AND (tChargenPreis.MengeBerechnet > 0)
     THEN tChargenPreis.PreisBerechnet
     ELSE tChargenPreis.PreisGeliefert
  END 

 , MengeA = CASE 
     WHEN tChargenPreis.PreisBerechnet > tChargenPreis.PreisGeliefert
     THEN tChargenPreis.MengeBerechnet
     ELSE tChargenPreis.MengeGeliefert
  END
 , MengeB = CASE 
     WHEN (tChargenPreis.GesamtPreisBerechnet > 0) AND (tChargenPreis.MengeBerechnet > 0)
     THEN tChargenPreis.MengeBerechnet
     ELSE tChargenPreis.MengeGeliefert
  END 

 , GesamtPreisA = CASE 
     WHEN tChargenPreis.GesamtPreisBerechnet > tChargenPreis.GesamtPreisGeliefert
     THEN tChargenPreis.GesamtPreisBerechnet
     ELSE tChargenPreis.GesamtPreisGeliefert
  END
 , GesamtPreisB = CASE 
     WHEN (tChargenPreis.GesamtPreisBerechnet > 0) AND (tChargenPreis.MengeBerechnet > 0)
     THEN tChargenPreis.GesamtPreisBerechnet
     ELSE tChargenPreis.GesamtPreisGeliefert
  END 

 , ZusatzkostenAnzPosGeliefert
 , ZusatzkostenAnzPosBerechnet
 , ZusatzkostenBetragGeliefert
 , ZusatzkostenBetragBerechnet 

 , ChargenKostenManuell AS ChargenKostenManuellGesamt
 
 , ChargenKostenManuellMenge = CASE
   WHEN tChargenPreis.MengeBerechnet > tChargenPreis.MengeGeliefert AND (tChargenPreis.MengeBerechnet > 0)
   THEN tChargenPreis.MengeBerechnet
   ELSE tChargenPreis.MengeGeliefert 
  END
 , ChargenKostenManuellPreis = CASE
    WHEN ((CASE WHEN tChargenPreis.MengeBerechnet > tChargenPreis.MengeGeliefert AND (tChargenPreis.MengeBerechnet > 0)  THEN tChargenPreis.MengeBerechnet ELSE tChargenPreis.MengeGeliefert  END) <> 0) 
       AND (ChargenKostenManuell <> 0)
     THEN (ChargenKostenManuell / (CASE WHEN tChargenPreis.MengeBerechnet > tChargenPreis.MengeGeliefert AND (tChargenPreis.MengeBerechnet > 0)  THEN tChargenPreis.MengeBerechnet ELSE tChargenPreis.MengeGeliefert  END))
     ELSE NULL
  END


 FROM (
 
  SELECT ELBELORChargen.Mandant, ELBELORChargen.abaArtikelCharge, ELBELORChargen.USER_PreisEK

  , MengeGeliefert = SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
  , GesamtPreisGeliefert = SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(KHKEKBelegePositionen.GesamtpreisInternEW, 0) )
  , PreisGeliefert = CASE SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
                 WHEN 0 THEN 0 
                 ELSE SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(KHKEKBelegePositionen.GesamtpreisInternEW, 0) ) / SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
                 END 

  , MengeBerechnet = SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
  , GesamtPreisBerechnet = SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(KHKEKBelegePositionen.GesamtpreisInternEW, 0) )
  , PreisBerechnet = CASE SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
                 WHEN 0 THEN 0 
                 ELSE SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(KHKEKBelegePositionen.GesamtpreisInternEW, 0) ) / SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
                 END 

  , ZusatzkostenAnzPosGeliefert = SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(tZkSplit.AnzZk, 0) )
  , ZusatzkostenAnzPosBerechnet = SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(tZkSplit.AnzZk, 0) ) 

  , ZusatzkostenBetragGeliefert = CASE SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
                 WHEN 0 THEN 0 
                 ELSE SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(tZkSplit.BetragEW, 0) ) / SUM( ABS(KHKEKBelegarten.GGGeliefert) * KHKEKBelegarten.GGGeliefertWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
                 END
  , ZusatzkostenBetragBerechnet = CASE SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
                 WHEN 0 THEN 0 
                 ELSE SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(tZkSplit.BetragEW, 0) ) / SUM( ABS(KHKEKBelegarten.GGBerechnet) * KHKEKBelegarten.GGBerechnetWirkung * ISNULL(KHKEKBelegePositionen.MengeBasis, 0) )
                 END 

  , ChargenKostenManuell = (SELECT SUM(ck.Betrag) AS ChargenKostenManuell
     FROM dalnoViaKosten AS ck  WITH (ReadUnCommitted)
    WHERE ck.Mandant = ELBELORChargen.Mandant AND ck.Artikelnummer = ELBELORChargen.Artikel AND ck.AuspraegungID = ELBELORChargen.AuspraegungID AND ck.Charge = ELBELORChargen.Charge 
    AND ck.Zuordnungsart = @Zuordnungsart)
   
  FROM ELBELORChargen
    INNER JOIN KHKEKBelegePositionenChargen WITH (ReadUnCommitted)
        ON KHKEKBelegePositionenChargen.Charge = ELBELORChargen.Charge AND KHKEKBelegePositionenChargen.Mandant = ELBELORChargen.Mandant AND KHKEKBelegePositionenChargen.BelPosStID = 0  
    INNER JOIN KHKEKBelegePositionen WITH (ReadUnCommitted)
        ON KHKEKBelegePositionen.Mandant = KHKEKBelegePositionenChargen.Mandant AND KHKEKBelegePositionen.BelPosID = KHKEKBelegePositionenChargen.BelPosId
        AND KHKEKBelegePositionen.Artikelnummer = ELBELORChargen.Artikel AND KHKEKBelegePositionen.AuspraegungID = ELBELORChargen.AuspraegungID
    INNER JOIN KHKEKBelege WITH (ReadUnCommitted) 
        ON KHKEKBelege.Mandant = KHKEKBelegePositionen.Mandant AND KHKEKBelege.BelID = KHKEKBelegePositionen.BelID 
    INNER JOIN KHKEKBelegarten WITH (ReadUnCommitted)
        ON KHKEKBelegarten.Kennzeichen = KHKEKBelege.Belegkennzeichen 

 LEFT JOIN 
    ( 
    SELECT zkSplit.Mandant, zkSplit.BelPosID
    , (SELECT v_eb.VorPosID FROM KHKEKBelegePositionen v_eb WITH (READUNCOMMITTED) WHERE v_eb.Mandant = zkSplit.Mandant AND v_eb.BelPosID = zkSplit.BelPosID) AS VorPosID
    , SUM(zkSplit.BetragEW * case isnull(zk.ReferenzBelID, 0) when 0 then isnull(zk.Wirkung, 0) else isnull(zk.ReferenzWirkung, 0) end) AS BetragEW
    , COUNT(*) AS AnzZk
    FROM abaEKBelegeZusatzkostenSplit zkSplit WITH (ReadUnCommitted) 
     INNER JOIN abaEKBelegeZusatzkosten zk WITH (ReadUncommitted) ON zk.Mandant = zkSplit.Mandant AND zk.BelID = zkSplit.BelID AND zk.ID = zkSplit.ID
    GROUP BY zkSplit.Mandant, zkSplit.BelPosID
    ) AS tZkSplit 
        ON tZkSplit.Mandant = KHKEKBelegePositionen.Mandant AND tZkSplit.VorPosID = KHKEKBelegePositionen.VorPosID ";

        // Lots whose manual flag is NULL count as not manual and are recalculated. Lots with no
        // matching purchase line drop out of the inner join and keep their values.
        commandText += @" WHERE ELBELORChargen.Mandant = @Mandant AND ISNULL(ELBELORChargen.USER_IstKostenManuell , 0) = 0";

        // Only a non-blank clause is appended. It follows the preceding condition directly, so it
        // has to continue that predicate.
        if (!string.IsNullOrWhiteSpace(abfBelegart))
          commandText += abfBelegart;

        // Artikel, AuspraegungID and Charge are grouped as well because the correlated subquery
        // for manual costs refers to them. The result joins back to the lot through Mandant and
        // abaArtikelCharge.
        commandText += @"
    GROUP BY ELBELORChargen.Mandant, ELBELORChargen.abaArtikelCharge, ELBELORChargen.USER_PreisEK 
    , ELBELORChargen.Artikel, ELBELORChargen.AuspraegungID, ELBELORChargen.Charge ) AS tChargenPreis  ) AS tChargenPreis2
             ON tChargenPreis2.Mandant = ELBELORChargen.Mandant AND tChargenPreis2.abaArtikelCharge = ELBELORChargen.abaArtikelCharge ";

        // Unset optional range values become their defaults. Zuordnungsart 3 selects which
        // dalnoViaKosten entries count as manual lot costs.
        var param = new
        {
          Mandant = (short)man.Id,
          FromBelegkennzeichen = recalcOptions.BelegartKennzeichen,
          BelegdatumVon = recalcOptions.BelegdatumVon.GetValueOrDefault(),
          BelegdatumBis = recalcOptions.BelegdatumBis.GetValueOrDefault(),
          BelegjahrVon = recalcOptions.BelegjahrVon.GetValueOrDefault(),
          BelegjahrBis = recalcOptions.BelegjahrBis.GetValueOrDefault(),
          BelegnummerVon = recalcOptions.BelegnummerVon.GetValueOrDefault(),
          BelegnummerBis = recalcOptions.BelegnummerBis.GetValueOrDefault(),
          BelIdVon = recalcOptions.BelIdVon.GetValueOrDefault(),
          BelIdBis = recalcOptions.BelIdBis.GetValueOrDefault(),
          Zuordnungsart = 3
        };

        // Beyond Mandant and Zuordnungsart, the statement uses only the range parameters that the
        // appended filter clause refers to.
        var rc = man.MainDevice.Execute(commandText, param);

        return rc;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        throw;
      }
    }
    #endregion
  }
}
