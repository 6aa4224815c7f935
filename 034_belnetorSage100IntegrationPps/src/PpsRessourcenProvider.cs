/*
 * Selects the resource list variant for an article and Auspraegung, and loads resource headers and
 * positions. Variant lookups read ELBELORPpsRessourcenKopf and filter by status codes, which
 * default to G and S. They order by status descending, then variant ascending, and take the first
 * row. The account-aware lookup first tries a variant preferred for the given customer and falls
 * back to the general query. GetRessourcen and GetRessourcenKopf build lists of equality clauses
 * and return the matching entity sets.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using System;
using System.Linq;

namespace belnetor.Sage100.Integration.Pps
{
    /// <summary>
    /// Prozesse und Funktionen für Ressourcen
    /// </summary>
    public static class PpsRessourcenProvider
    {
        /// <summary>
        /// Ermittelt den Ressourcenkopf
        /// </summary>
        /// <param name="man"></param>
        /// <param name="artikelnummer"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="status"></param>
        /// <returns></returns>
        public static string GetPpsRessourcenKopfVariante1(Mandant man, string artikelnummer, int auspraegungId, string[] status = null)
        {
            // Delegates with a null account, so only the general lookup runs.
            return GetPpsRessourcenKopfVariante1(man, artikelnummer, auspraegungId, null, status);
        }

         /// <summary>
          /// Ermittelt den Ressourcenkopf
          /// </summary>
          /// <param name="man"></param>
          /// <param name="artikelnummer"></param>
          /// <param name="auspraegungId"></param>
          /// <param name="kto"></param>
          /// <param name="status"></param>
          /// <returns></returns>
        public static string GetPpsRessourcenKopfVariante1(Mandant man, string artikelnummer, int auspraegungId, string kto,
            string[] status = null)
        {
            // Both checks pass the field name as the exception's parameter name; a blank article
            // number is rejected like a null one.
            if (man == null)
                throw new ArgumentNullException("Mandant");

            if (string.IsNullOrWhiteSpace(artikelnummer))
                throw new ArgumentNullException("Artikelnummer");


            // A null or empty status array is replaced with G and S, so status is never empty
            // afterwards and the IN filter below is always appended.
            if (status == null || status.Length == 0)
                status = new[] {"G", "S"};

            string commandText, result;

            // Kontobezogene Stückliste aus abaArtikelKunden holen. Alte Fertigungsaufträge dürfen auf den ursprünglichen Ressourcenkopf zugreifen
            // andere Stückliste kann Probleme bedeuten Z.B. beim Produktionscockpit, da Unterbaugruppen neu gewählt werden usw.
            if (!string.IsNullOrWhiteSpace(kto))
            {
                // Reads the customer's preferred variant from ELBELORArtikelKunden. A null or blank
                // value falls through to the general lookup.
                commandText =
                    "select top 1 isnull(USER_RessourcenVariante, '') as USER_RessourcenVariante from ELBELORArtikelKunden  with (readuncommitted) where Mandant = @Mandant and Kunde = @kto and Artikelnummer = @artikelnummer and AuspraegungId = @auspraegungId";

                result = man.MainDevice.ExecuteScalar<string>(commandText, new
                    {
                        Mandant = man.Id,
                        kto,
                        artikelnummer,
                        auspraegungId
                    }
                );

                // The preferred variant is used only if it also exists as a header with an allowed
                // status that is not marked IstFremdfertigung. The query reuses result as the
                // variante parameter and overwrites it with the variant found.
                if (!string.IsNullOrWhiteSpace(result))
                {
                    commandText =
                        "select top 1 Variante from ELBELORPpsRessourcenKopf with (readuncommitted)  where Mandant = @Mandant and Artikelnummer = @artikelnummer AND AuspraegungID = @auspraegungId AND Variante = @variante AND ISNULL(IstFremdfertigung, 0) = 0";
                    if (status.Length > 0)
                    {
                        commandText += " and [Status] in @status";
                    }

                    // Descending status puts S before G. With header 01 in status G and header 02
                    // in status S, 02 is returned.
                    commandText += " order by [Status] desc, Variante asc";

                    result = man.MainDevice.ExecuteScalar<string>(commandText,
                        new {Mandant = man.Id, artikelnummer, auspraegungId, variante = result, status}
                    );

                    // Gefunden, gewünschte Variante in der Resourcenliste vorhanden?
                    if (!string.IsNullOrWhiteSpace(result))
                        return result;
                }
            }

            // General lookup, reached when no account is given or the preferred variant is blank
            // or not found: the same filters without a variant.
            commandText =
                "select top 1 Variante from ELBELORPpsRessourcenKopf with (readuncommitted)  where Mandant = @Mandant and Artikelnummer = @artikelnummer AND AuspraegungID = @auspraegungId AND ISNULL(IstFremdfertigung, 0) = 0";

            if (status.Length > 0)
            {
                commandText += " and [Status] in @status";
            }

            commandText += " order by [Status] desc, Variante asc";

            // Null when no header matches.
            result = man.MainDevice.ExecuteScalar<string>(commandText,
                new {Mandant = man.Id, artikelnummer, auspraegungId, status});

            return result;
        }


          /// <summary>
          /// Prozesse Prozesse und Funktionen für Ressourcen
          /// </summary>
          /// <param name="man"></param>
          /// <param name="artikelnummer"></param>
          /// <param name="auspraegungId"></param>
          /// <param name="konto"></param>
          /// <param name="status"></param>
          /// <returns></returns>
        public static string GetPpsVarianteFf(Mandant man, string artikelnummer, int auspraegungId, string konto,
            string[] status = null)
        {
            if (status == null || status.Length == 0)
                status = new[] {"G", "S"};

            // Joins headers with their positions on Mandant, article, Auspraegung and variant. A
            // variant qualifies only if one of its FF positions names konto as Fremdfertiger;
            // IstFremdfertigung is not filtered in this query.
            string commandText = "select top 1 r.Variante from ELBELORPpsRessourcenKopf r with (readuncommitted)  " +
                                 "inner join ELBELORPpsRessourcenPositionen rp with (readuncommitted) on r.mandant = rp.Mandant and r.Artikelnummer = rp.Artikelnummer and r.AuspraegungId = rp.AuspraegungIdKopf  and r.Variante = rp.Variante " +
                                 "where r.Mandant = @Mandant and r.Artikelnummer = @Artikelnummer AND r.AuspraegungID = @AuspraegungId";

            if (status.Length > 0)
            {
                commandText += " and r.[Status] in @Status";  
            }

            // Same ordering as the general lookup: highest status first, then lowest variant.
            commandText += "  and rp.Fremdfertiger = @Fremdfertiger and rp.RessourceTyp = 'FF' order by r.[Status] desc, r.variante asc";

            // Null when no variant has a matching subcontracting position.
            string result = man.MainDevice.ExecuteScalar<string>(commandText,
                new {Mandant = man.Id, Artikelnummer = artikelnummer, AuspraegungId = auspraegungId, Fremdfertiger = konto, Status = status});

            return result;
        }



        /// <summary>
        /// Prozesse und Funktionen für die Ressourcen
        /// </summary>
        /// <param name="man"></param>
        /// <param name="artikel"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="variante"></param>
        /// <returns></returns>
        public static PpsRessourcenPositionenSet GetRessourcen(Mandant man, string artikel, int auspraegungId, string variante)
        {
            // Mandant, article and Auspraegung are always filtered; positions are matched on
            // AuspraegungIDKopf, the Auspraegung of their header.
            var Query = new QueryParameterList();
            Query.AddClauseParameter(new ClauseParameter
            {
                FieldName = "Mandant",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = man.Id
            });
            Query.AddClauseParameter(new ClauseParameter
            {
                FieldName = "Artikelnummer",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = artikel
            });
            Query.AddClauseParameter(new ClauseParameter
            {
                FieldName = "AuspraegungIDKopf",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = auspraegungId
            });
            // A blank variant adds no filter, so positions of all variants of the article are
            // returned.
            if (!string.IsNullOrWhiteSpace(variante))
            {
                Query.AddClauseParameter(new ClauseParameter
                {
                    FieldName = "Variante",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = variante
                });
            }

            return man.MainDevice.Entities.PpsRessourcenPositionen.GetList(Query);
        }


         /// <summary>
          /// Ermittelt den Ressourcenkopf
          /// </summary>
          /// <param name="man"></param>
          /// <param name="artikel"></param>
          /// <param name="auspraegungId"></param>
          /// <param name="variante"></param>
          /// <returns></returns>
        public static PpsRessourcenkopfSet GetRessourcenKopf(Mandant man, string artikel, int auspraegungId, string variante)
        {
            var Query = new QueryParameterList();
            Query.AddClauseParameter(new ClauseParameter
            {
                FieldName = "Mandant",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = man.Id
            });
            Query.AddClauseParameter(new ClauseParameter
            {
                FieldName = "Artikelnummer",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = artikel
            });
            // Headers are filtered on AuspraegungID, whereas GetRessourcen filters positions on
            // AuspraegungIDKopf.
            Query.AddClauseParameter(new ClauseParameter
            {
                FieldName = "AuspraegungID",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = auspraegungId
            });
            // Without a variant, every header of the article and Auspraegung is returned.
            if (!string.IsNullOrWhiteSpace(variante))
            {
                Query.AddClauseParameter(new ClauseParameter
                {
                    FieldName = "Variante",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = variante
                });
            }

            return man.MainDevice.Entities.PpsRessourcenkopf.GetList(Query);
        }
    }
}
