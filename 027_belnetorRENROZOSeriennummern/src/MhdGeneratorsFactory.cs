/*
 * Entry point for MHD generation. All overloads end in one method that returns the serial number's
 * own expiry date if it is valid, and otherwise hands off to a generator chosen by the article's
 * special-rule user field. When only a variant and an optional creation date are given, an unsaved
 * serial item is built first so that the generators can read its creation date and user fields.
 */
using belnetor.RENROZO.Seriennummern.Properties;
using belnetor.Shared;
using belnetor.Shared.Data;

using System;
using System.Collections.Generic;
using System.Data;
using System.Text;

namespace belnetor.RENROZO.Seriennummern
{
    public static class MhdGeneratorsFactory
    {
        public static DateTime? GenerateMhd(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, int auspraegungId)
        {
            return GenerateMhd(conn, trans, artikel, auspraegungId, null);
        }

        public static DateTime? GenerateMhd(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, int auspraegungId, DateTime? erstelltDatum)
        {
            // Create resolves ErstelltDatum from the mandant's settings when erstelltDatum is null
            // or invalid; no serial number or order id is set.
            SeriennummerItem seriennummer = SeriennummerData.Create(conn, trans, artikel.Mandant, artikel.Artikelnummer, auspraegungId, null, null, null, erstelltDatum, null);
            return GenerateMhd(conn, trans, artikel, seriennummer);
        }

        public static DateTime? GenerateMhd(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, SeriennummerItem seriennummer)
        {
            if (seriennummer.Verfallsdatum.GetValueOrDefault().IsSageValidDateTime())
                return seriennummer.Verfallsdatum;

            IMhdGenerator generator = GetGenerator(artikel);
            if (generator == null)
                throw new ApplicationException(string.Format(Resources.ErrorNoMhdGeneratorDefined, artikel.Artikelnummer));

            return generator.Generate(conn, trans, artikel.Mandant, artikel, seriennummer);
        }

        private static IMhdGenerator GetGenerator(ArtikelItem artikel)
        {
            string sonderregel = artikel.UserDefinedFields[nameof(ArtikelUdf.USER_SeriennummerMHDSonderregel)].GetString();

            // Matching uses the uppercased label, so case differences in the stored value don't
            // matter. A null or unknown label selects the default generator.
            switch (sonderregel?.ToUpper())
            {
                case "VERFALLSDATUM (ÄLTESTES MHD AUS MATERIALENTNAHMEN)":
                    return new MhdGenMaMhdToFertigmeldung();
                // This label maps to MhdGenMonatsendeStichtag15.
                case "VERFALLSDATUM (MONATSENDE, STICHTAG=15)":
                    return new MhdGenMonatsendeStichtag15();
                default:
                    return new MhdGenDefault();
            }
        }


    }
}
