using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Builds the batch number of a new batch (ChargeGeneratorsFactory picks one by the article's
    /// USER_ChargennummerRegel). cacheChargenGenerated holds numbers handed out but not yet saved.
    /// </summary>
    public interface IChargenummerGenerator
    {
        ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem);

        ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated);
    }
}
