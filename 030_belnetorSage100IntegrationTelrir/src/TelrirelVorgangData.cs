/*
 * Builds and runs Dapper queries and updates over the documents and positions of a Vorgang for one
 * Mandant. Each method chooses purchase (EK) or sales (VK) tables from the Erfassungsart. It then
 * either fills the table and filter placeholders of a shared SQL template or builds its own
 * statement, and runs it on man.MainDevice with an anonymous parameter object. All reads use
 * readuncommitted hints. VorgangPositionenErledigen and VorgangPositionenReactivate write
 * GGErfuellt on Vorgang positions, and VorgangPositionenErledigen also deletes matching
 * ELBELORDispoArtikel rows.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel;

/// <summary>
///     Telrirel specific helper class to work with vorgang and belege
/// </summary>
public static class TelrirelVorgangData
{
    /// <summary>
    /// {0} takes EK or VK to form table names such as ELBELOREKBelege, and {1} takes a
    /// where-condition. The inner join to Belegarten keeps only documents whose Belegkennzeichen
    /// has a Belegart row, and ids come back in BelId order.
    /// </summary>
    private const string _belegVorgangSql = "select b.BelId from ELBELOR{0}Belege b with (readuncommitted) " +
                                            " left join ELBELOR{0}BelegeVorgaenge bv with (readuncommitted) on b.Mandant = bv.Mandant and b.BelID = bv.BelID " +
                                            " inner join ELBELOR{0}Belegarten ba with (readuncommitted) on b.Belegkennzeichen = ba.Kennzeichen" +
                                            "  where b.Mandant = @manId and bv.VorId = @vorId and {1} order by b.BelId";

    /// <summary>
    /// Uses the same {0}/{1} scheme, selecting the positions of one VorPosId together with their
    /// document's Belegjahr and Belegnummer, ordered by BelPosId.
    /// </summary>
    private const string _belegPositionenVorgangpositionSql = "select b.Belegjahr, b.Belegnummer, bp.BelPosId, bp.BelId, bp.VorPosId, bp.Einzelpreis " +
                                                              " from ELBELOR{0}BelegePositionen bp with (readuncommitted) " +
                                                              " inner join ELBELOR{0}Belege b with (readuncommitted) on b.Mandant = bp.Mandant and b.BelID = bp.BelID" +
                                                              "  inner join ELBELOR{0}Belegarten ba with (readuncommitted) on b.Belegkennzeichen = ba.Kennzeichen" +
                                                              "  where b.Mandant = @manId and bp.VorPosId = @vorPosId and {1} order by bp.BelPosId";

    /// <summary>
    /// Used as a subquery in place of a kennzeichen parameter, so the IN filter accepts every
    /// Kennzeichen in the Belegarten table.
    /// </summary>
    private const string _belegartenSql = "select Kennzeichen from ELBELOR{0}Belegarten with (readuncommitted)";

    /// <summary>
    /// Passes a null kennzeichen, so documents of all Belegarten match.
    /// </summary>
    public static IEnumerable<int> GetBelege(Mandant man, int vorId, Erfassungsart erfassungsart)
    {
        return GetBelege(man, vorId, erfassungsart, null);
    }

    /// <summary>
    ///     Get BelId from belegtable and vorgangbeleg intersection (schnittmenge)
    /// </summary>
    public static IEnumerable<int> GetBelege(Mandant man, int vorId, Erfassungsart erfassungsart, string belegkennzeichen)
    {
        // For example, Einkauf gives "EK", so the query reads ELBELOREKBelege,
        // ELBELOREKBelegeVorgaenge and ELBELOREKBelegarten.
        var src = erfassungsart.Equals(Erfassungsart.Einkauf) ? "EK" : "VK";

        // {1} is replaced as plain text before string.Format runs, so Format only fills {0}.
        var _sql = string.Format(_belegVorgangSql.Replace("{1}", "b.Belegkennzeichen IN (@belegkennzeichen)"), src);
            
        // With a blank kennzeichen the parameter name is swapped for the Belegarten subquery,
        // giving "IN (select Kennzeichen from ...)". Otherwise the filter compares against the
        // single kennzeichen value.
        if (string.IsNullOrWhiteSpace(belegkennzeichen))
            _sql = _sql.Replace("@belegkennzeichen", string.Format(_belegartenSql, src));

        var prArgs = new
        {
            manId = man.Id,
            vorId,
            belegkennzeichen
        };

        // The Dapper result is returned without ToList, unlike the GetVorgangPositions methods.
        return GenericDeviceDapper.Query<int>((GenericDevice) man.MainDevice, _sql, prArgs);
    }

    /// <summary>
    /// Forwards with a null kennzeichen, so positions of all Belegarten match.
    /// </summary>
    public static IEnumerable<TelrirelBelegPosition> GetBelegePositionen(Mandant man, int vorId, Erfassungsart erfassungsart)
    {
        return GetBelegePositionen(man, vorId, erfassungsart, null);
    }

    public static IEnumerable<TelrirelBelegPosition> GetBelegePositionen(Mandant man, int vorPosId, Erfassungsart erfassungsart, string belegkennzeichen)
    {
        var src = erfassungsart.Equals(Erfassungsart.Einkauf) ? "EK" : "VK";

        var kennzeichen = belegkennzeichen;

        // Unlike GetBelege, both placeholders are filled in one Format call, and the filter refers
        // to @kennzeichen.
        var _sql = string.Format(_belegPositionenVorgangpositionSql, src, "b.Belegkennzeichen IN (@kennzeichen)");

        if (string.IsNullOrWhiteSpace(kennzeichen))
            _sql = _sql.Replace("@kennzeichen", string.Format(_belegartenSql, src));

        var prArgs = new
        {
            manId = man.Id,
            vorPosId,
            kennzeichen
        };

        return GenericDeviceDapper.Query<TelrirelBelegPosition>((GenericDevice) man.MainDevice, _sql, prArgs);
    }
	
    /// <summary>
    /// Returns documents of the Vorgang whose GGBestellt is -1 and whose GGBestelltWirkung equals
    /// bestelltwirkung. The Liefer, Berechnet and Retour variants below follow the same pattern,
    /// each with its own column pair.
    /// </summary>
    public static IEnumerable<int> GetBestellBelege(Mandant man, int vorId, Erfassungsart erfassungsart, short bestelltwirkung)
    {
        var src = erfassungsart.Equals(Erfassungsart.Einkauf) ? "EK" : "VK";

        var _sql = string.Format(_belegVorgangSql, src, "GGBestellt = -1 and GGBestelltWirkung = @wirkung");

        var prArgs = new
        {
            manId = man.Id,
            vorId,
            wirkung = bestelltwirkung
        };

        return GenericDeviceDapper.Query<int>((GenericDevice) man.MainDevice, _sql, prArgs);
    }

    /// <summary>
    /// Same pattern with GGGeliefert and GGGeliefertWirkung.
    /// </summary>
    public static IEnumerable<int> GetLieferBelege(Mandant man, int vorId, Erfassungsart erfassungsart, short lieferwirkung)
    {
        var src = erfassungsart.Equals(Erfassungsart.Einkauf) ? "EK" : "VK";

        var _sql = string.Format(_belegVorgangSql, src, "GGGeliefert = -1 and GGGeliefertWirkung = @wirkung");

        var prArgs = new
        {
            manId = man.Id,
            vorId,
            wirkung = lieferwirkung
        };

        return GenericDeviceDapper.Query<int>((GenericDevice) man.MainDevice, _sql, prArgs);
    }

    /// <summary>
    /// Same pattern with GGBerechnet and GGBerechnetWirkung.
    /// </summary>
    public static IEnumerable<int> GetBerechnetBelege(Mandant man, int vorId, Erfassungsart erfassungsart, short berechnetwirkung)
    {
        var src = erfassungsart.Equals(Erfassungsart.Einkauf) ? "EK" : "VK";

        var _sql = string.Format(_belegVorgangSql, src, "GGBerechnet = -1 and GGBerechnetWirkung = @wirkung");

        var prArgs = new
        {
            manId = man.Id,
            vorId,
            wirkung = berechnetwirkung
        };

        return GenericDeviceDapper.Query<int>((GenericDevice) man.MainDevice, _sql, prArgs);
    }

    /// <summary>
    /// Same pattern with GGRetour and GGRetourWirkung.
    /// </summary>
    public static IEnumerable<int> GetRetourBelege(Mandant man, int vorId, Erfassungsart erfassungsart, short retourwirkung)
    {
        var src = erfassungsart.Equals(Erfassungsart.Einkauf) ? "EK" : "VK";

        var _sql = string.Format(_belegVorgangSql, src, "GGRetour = -1 and GGRetourWirkung = @wirkung");

        var prArgs = new
        {
            manId = man.Id,
            vorId,
            wirkung = retourwirkung
        };

        return GenericDeviceDapper.Query<int>((GenericDevice) man.MainDevice, _sql, prArgs);
    }

    /// <summary>
    /// Sets GGErfuellt to -1 on the given Vorgang positions. It also deletes ELBELORDispoArtikel
    /// rows of the disposition type for the document positions that reference those VorPosIds. Both
    /// statements run as one batch in a single Execute call.
    /// </summary>
    public static void VorgangPositionenErledigen(Mandant man, int[] vorPosIds, Erfassungsart erfassungsart)
    {
        var src = erfassungsart.Equals(Erfassungsart.Einkauf) ? "KHKEKVorgaengePositionen" : "KHKVKVorgaengePositionen";
        var source = erfassungsart.Equals(Erfassungsart.Einkauf) ? "KHKEKBelegePositionen" : "KHKVKBelegePositionen";
        // For example, Einkauf selects Bestelldisposition and Verkauf selects Reservierung. The
        // enum is cast to short and written into the SQL text as a number rather than sent as a
        // parameter.
        var dispotyp = erfassungsart.Equals(Erfassungsart.Einkauf) ? DispositionsTyp.Bestelldisposition : DispositionsTyp.Reservierung;

        // Dapper expands "in @vorPosIds" into one parameter per id. The delete and its subquery
        // filter by Mandant.
        var _sql = $"update {src} set GGErfuellt = -1 where Mandant = @manId and VorPosID in @vorPosIds;" +
                   $" delete from ELBELORDispoArtikel where Mandant = @manId and BelPosID in (select BelPosID from {source} where Mandant = @manId and VorPosId in @vorPosIds) and Type = {(short) dispotyp}";

        // With an empty array, Dapper's list expansion matches no ids, so neither statement
        // touches any rows.
        var prArgs = new
        {
            manId = man.Id,
            vorPosIds
        };

        GenericDeviceDapper.Execute((GenericDevice) man.MainDevice, _sql, prArgs);
    }


    /// <summary>
    /// Sets GGErfuellt back to 0 for the given positions and leaves ELBELORDispoArtikel unchanged.
    /// Its parameter order puts erfassungsart before vorPosIds, unlike VorgangPositionenErledigen.
    /// </summary>
    public static void VorgangPositionenReactivate(Mandant man, Erfassungsart erfassungsart, int[] vorPosIds)
    {
        var src = erfassungsart.Equals(Erfassungsart.Einkauf) ? "KHKEKVorgaengePositionen" : "KHKVKVorgaengePositionen";

        var _sql = "update " + src + " set GGErfuellt = 0 where Mandant = @manId and VorPosId in @vorPosIds";

        var prArgs = new
        {
            manId = man.Id,
            vorPosIds
        };

        GenericDeviceDapper.Execute((GenericDevice) man.MainDevice, _sql, prArgs);
    }

    public static bool RechnungMitAbsolutRabattExists(Mandant man, Erfassungsart erfassungsart, int vorId, short ggBerechnetWirkung, int ignoreBelId)
    {
        var belegArten = new Belegarten();
        // Verkauf selects the KHKVK tables; every other Erfassungsart selects KHKEK.
        var source = erfassungsart.Equals(Erfassungsart.Verkauf) ? "KHKVKBelege" : "KHKEKBelege";
        var belegSource = erfassungsart.Equals(Erfassungsart.Verkauf) ? "KHKVKBelegarten" : "KHKEKBelegarten";
        // The invoice kennzeichen for the given Wirkung come from Belegarten, with the short cast
        // to GleichgewichtsstatistikWirkung.
        var kennzeichen = belegArten.RechnungsbelegeGleichgewichtsstatistik(man, erfassungsart, (GleichgewichtsstatistikWirkung) ggBerechnetWirkung);

        // Without a kennzeichen no query runs and the result is false.
        if (string.IsNullOrWhiteSpace(kennzeichen)) return false;
            
        // True when any invoice of the process uses an absolute discount in one of the three
        // discount slots. The document given by ignoreBelId is excluded.
        var sql = $" select 1 from {source} b with (readuncommitted) " +
                  $" inner join {belegSource} ba with(readuncommitted) " +
                  $"    on b.Belegkennzeichen = ba.Kennzeichen " +
                  $" where b.Mandant = @manId and b.VorId = @vorId and b.BelID <> @ignoreBelId and ba.Kennzeichen in (@kennzeichen) and (b.RabattAbsolut1 = -1 or b.RabattAbsolut2 = -1 or b.RabattAbsolut3 = -1)";

        // kennzeichen is bound as one parameter, so the IN filter compares against that single
        // string.
        var prArgs = new
        {
            manId = man.Id,
            vorId,
            kennzeichen,
            ignoreBelId
        };

        return GenericDeviceDapper.ExecuteScalar<bool>((GenericDevice) man.MainDevice, sql, prArgs);
    }

    /// <summary>
    /// Maps every column of each Vorgang position of vorId into a VorgangPositionItem. ToList
    /// materializes the rows before they are returned, and an empty list means no positions were
    /// found.
    /// </summary>
    public static IEnumerable<VorgangPositionItem> GetVorgangPositionsByVorId(Mandant man, Erfassungsart erfassungsart, int vorId)
    {
        var source = erfassungsart == Erfassungsart.Verkauf ? "KHKVKVorgaengePositionen" : "KHKEKVorgaengePositionen";

        var sqlVorgangSelect = $"select * from {source} with (readuncommitted) where Mandant = @manId and VorID = @vorId";

        var prArgs = new
        {
            manId = man.Id,
            vorId
        };

        var vorgangPos = GenericDeviceDapper.Query<VorgangPositionItem>((GenericDevice) man.MainDevice, sqlVorgangSelect, prArgs).ToList();

        return vorgangPos;
    }
        
    /// <summary>
    /// Same as GetVorgangPositionsByVorId, narrowed to one Artikelnummer and AuspraegungID.
    /// </summary>
    public static IEnumerable<VorgangPositionItem> GetVorgangPositionsByVorIdAndArtikel(Mandant man, Erfassungsart erfassungsart, int vorId, string artikelnummer, int auspraegungId)
    {
        var source = erfassungsart == Erfassungsart.Verkauf ? "KHKVKVorgaengePositionen" : "KHKEKVorgaengePositionen";

        var sqlVorgangSelect = $"select * from {source} with (readuncommitted) where Mandant = @manId and VorID = @vorId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";

        var prArgs = new
        {
            manId = man.Id,
            vorId,
            artikelnummer,
            auspraegungId
        };

        var vorgangPos = GenericDeviceDapper.Query<VorgangPositionItem>((GenericDevice) man.MainDevice, sqlVorgangSelect, prArgs).ToList();

        return vorgangPos;
    }

    /// <summary>
    /// Selects by VorPosID alone within the Mandant, returning an empty list when no position
    /// matches.
    /// </summary>
    public static IEnumerable<VorgangPositionItem> GetVorgangPositionsByVorPosId(Mandant man, Erfassungsart erfassungsart, int vorPosId)
    {
        var source = erfassungsart == Erfassungsart.Verkauf ? "KHKVKVorgaengePositionen" : "KHKEKVorgaengePositionen";

        var sqlVorgangSelect = $"select * from {source} with (readuncommitted) where Mandant = @manId and VorPosID = @vorPosId";

        var prArgs = new
        {
            manId = man.Id,
            vorPosId
        };

        var vorgangPos = GenericDeviceDapper.Query<VorgangPositionItem>((GenericDevice) man.MainDevice, sqlVorgangSelect, prArgs).ToList();

        return vorgangPos;
    }
}
