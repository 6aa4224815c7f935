using System;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Computes the best-before date (MHD) of a serial number (MhdGeneratorsFactory picks one by the
    /// article's rule).
    /// </summary>
    public interface IMhdGenerator
    {
        DateTime? Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummerItem);
    }
}
