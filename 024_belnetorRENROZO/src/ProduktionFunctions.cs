/*
 * Looks up which production variant is configured for a mandant and, from that, which table holds
 * its production orders.
 */
using System;
using System.Data;
using belnetor.RENROZO.Properties;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO
{
    public static class ProduktionFunctions
    {
        public static string GetVarianteProduktion(IDbConnection conn, IDbTransaction transaction, short manId)
        {
            var variante = MandantPropertyManager.GetValue(conn, transaction, manId, 250203919, null);

            // A null, empty or blank setting throws, so callers always get a non-blank variant,
            // and TableFertigungsAuftraege passes the exception on.
            if (string.IsNullOrWhiteSpace(variante))
                throw new System.InvalidOperationException(Resources.errNoProductionVariantDefined);

            return variante;
        }

        public static string TableFertigungsAuftraege(IDbConnection conn, IDbTransaction transaction, short manId)
        {
            var variane = GetVarianteProduktion(conn, transaction, manId);

            // Only this exact variant string selects the PPS order table; every other variant uses
            // the pallet order table.
            if (variane == "Bauknecht PPS")
                return "ELBELORPpsFaBelege";

            return "abaPalettenFertigungsAuftraege";
        }
    }
}
