using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Builds new serial numbers (SeriennummerGeneratorsFactory picks one by the article's
    /// USER_SeriennummerRegel). cacheSeriennummernGenerated holds numbers handed out but not yet saved.
    /// </summary>
    public interface ISeriennummerGenerator
    {
        IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern);

        IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern, List<belnetor.Shared.Data.SeriennummerItem> cacheSeriennummernGenerated);
    }
}
