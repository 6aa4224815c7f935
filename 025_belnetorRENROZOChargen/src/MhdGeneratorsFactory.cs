/*
 * Supplies best-before dates. A valid Verfallsdatum already on the batch is returned unchanged.
 * Otherwise a generator is chosen from the article's USER_MHDSonderregel text, with MhdGenDefault
 * as the fallback. The overloads without a batch first build one through ChargeData.Create.
 */
using belnetor.RENROZO.Chargen.Properties;
using belnetor.Shared;
using belnetor.Shared.Data;
using System;
using System.Data;

namespace belnetor.RENROZO.Chargen
{
    public static class MhdGeneratorsFactory
    {
        public static DateTime? GenerateMhd(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, int auspraegungId)
        {
            return GenerateMhd(conn, trans, artikel, auspraegungId, null);
        }

        public static DateTime? GenerateMhd(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, int auspraegungId, DateTime? erstelltDatum)
        {
            // The batch is built without a batch number or expiry date, and the client is taken
            // from the article.
            var charge = ChargeData.Create(conn, trans, artikel.Mandant, artikel.Artikelnummer, auspraegungId, charge: null, verfallsdatum: null, erstelltDatum: erstelltDatum);
            return GenerateMhd(conn, trans, artikel, charge);
        }

        /// <summary>
        /// Erstellt (wenn vorhanden) das MHD
        /// </summary>
        /// <param name="conn">Db connection</param>
        /// <param name="trans">DB transaction</param>
        /// <param name="artikel">zu nutzendender Artikel</param>
        /// <param name="charge">Chargennummer (nicht null)</param>
        public static DateTime? GenerateMhd(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, ChargeItem charge)
        {
            // A valid existing expiry date is returned before any generator is chosen.
            if (charge.Verfallsdatum.GetValueOrDefault().IsSageValidDateTime()) return charge.Verfallsdatum;

            var regelGen = GetGenerator(artikel);


            DateTime? mhd;
            if (regelGen != null) mhd = regelGen.Generate(conn, trans, artikel.Mandant, artikel, charge);
            else throw new ApplicationException(string.Format(Resources.ErrorNoMhdGeneratorDefined, artikel.Artikelnummer));

            return mhd;
        }

        private static IMhdGenerator GetGenerator(ArtikelItem artikel)
        {
            var sonderregel = artikel.UserDefinedFields["USER_MHDSonderregel"].GetString();
            // Upper-casing makes the rule text match regardless of case. Null, empty or unknown
            // text selects MhdGenDefault.
            switch (sonderregel?.ToUpper())
            {
                case "VERFALLSDATUM (ÄLTESTES MHD AUS MATERIALENTNAHMEN)":
                    return new MhdGenMaMhdToFertigmeldung();
                // This rule name returns MhdGenMonatsendeStichtag15.
                case "VERFALLSDATUM (MONATSENDE, STICHTAG=15)":
                    return new MhdGenMonatsendeStichtag15();
                default:
                    return new MhdGenDefault();
            }
        }
    }
}
