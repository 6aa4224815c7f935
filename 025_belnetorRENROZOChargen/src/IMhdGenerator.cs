using System;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Computes the best-before date (MHD) of a batch (MhdGeneratorsFactory picks one by the
    /// article's USER_MHDSonderregel).
    /// </summary>
    public interface IMhdGenerator
    {
        DateTime? Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem);
    }
}
