/*
 * Fills in label count columns of abaArtikelEtikettenBerichtDrucker for articles selected by
 * article number and article group ranges. Execute builds one shared WHERE clause and parameter
 * object from the macro inputs, then calls ProcessAnzahlEtiketten once per ticked area (master
 * data, purchasing, sales, production, standard count), each call targeting a different column.
 * That helper either overwrites existing non-null values, or first inserts missing article and
 * variant rows and then sets the column where it is still null. Row counts from each call are
 * concatenated into cancelMessage, which the caller receives as a result report while cancel stays
 * false.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    // Makro-Ablauf: Grundlagen-Anzahl-Etiketten
    public class MacroProcessGrundlagenAnzahlEtiketten : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MacroProcessGrundlagenAnzahlEtiketten"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var artikelnummerVon = ConversionHelper.ToString(parameters.TryGetItem("ArtikelnummerVon").Value);
                var artikelnummerBis = ConversionHelper.ToString(parameters.TryGetItem("ArtikelnummerBis").Value);
                var artikelgruppeVon = ConversionHelper.ToString(parameters.TryGetItem("ArtikelgruppeVon").Value);
                var artikelgruppeBis = ConversionHelper.ToString(parameters.TryGetItem("ArtikelgruppeBis").Value);
                var anzahl = ConversionHelper.ToInt32(parameters.TryGetItem("Anzahl").Value);
                var ueberschreiben = ConversionHelper.ToBoolean(parameters.TryGetItem("WerteUeberschreiben").Value);
                var standardAnzahl = ConversionHelper.ToBoolean(parameters.TryGetItem("StandardAnzahl").Value);
                var einkaufsbereich = ConversionHelper.ToBoolean(parameters.TryGetItem("Einkaufsbereich").Value);
                var verkaufsbereicht = ConversionHelper.ToBoolean(parameters.TryGetItem("Verkaufsbereich").Value);
                var fertigungsbereich = ConversionHelper.ToBoolean(parameters.TryGetItem("Fertigungsbereich").Value);
                var stammdaten = ConversionHelper.ToBoolean(parameters.TryGetItem("Stammdaten").Value);

                // The clause always opens with WHERE on the Mandant, so every optional range and
                // every SQL fragment appended later can start with AND. For example, only
                // ArtikelnummerVon 1000 yields WHERE ELBELORArtikel.Mandant = @Mandant AND
                // ELBELORArtikel.Artikelnummer >= @ArtikelnummerVon. A blank bound leaves that
                // side unrestricted.
                string sqlClause = " WHERE ELBELORArtikel.Mandant = @Mandant ";
                if (!String.IsNullOrWhiteSpace(artikelnummerVon)) sqlClause += " AND ELBELORArtikel.Artikelnummer >= @ArtikelnummerVon";
                if (!String.IsNullOrWhiteSpace(artikelnummerBis)) sqlClause += " AND ELBELORArtikel.Artikelnummer <= @ArtikelnummerBis";
                if (!String.IsNullOrWhiteSpace(artikelgruppeVon)) sqlClause += " AND ELBELORArtikel.Artikelgruppe >= @ArtikelgruppeVon";
                if (!String.IsNullOrWhiteSpace(artikelgruppeBis)) sqlClause += " AND ELBELORArtikel.Artikelgruppe <= @ArtikelgruppeBis";
                // Parameter-Objekt für ADO-NET-Provider anlegen
                var sqlParams = new
                {
                    Mandant = Mandant.Id,
                    ArtikelnummerVon = artikelnummerVon,
                    ArtikelnummerBis = artikelnummerBis,
                    ArtikelgruppeVon = artikelgruppeVon,
                    ArtikelgruppeBis = artikelgruppeBis,
                    Anzahl = anzahl
                };

                // The area calls run in this fixed order, and each appends its lines to whatever
                // cancelMessage already held. An exception from any of them skips the remaining
                // areas, this method does not undo statements already run, and the catch below
                // replaces the accumulated text with the exception message.
                if (stammdaten) cancelMessage += ProcessAnzahlEtiketten("Faktor", "Stammdaten", sqlClause, sqlParams, ueberschreiben);
                if (einkaufsbereich) cancelMessage += ProcessAnzahlEtiketten("FaktorEK", "Einkauf", sqlClause, sqlParams, ueberschreiben);
                if (verkaufsbereicht) cancelMessage += ProcessAnzahlEtiketten("FaktorVK", "Verkauf", sqlClause, sqlParams, ueberschreiben);
                if (fertigungsbereich) cancelMessage += ProcessAnzahlEtiketten("FaktorPPS", "Fertigung", sqlClause, sqlParams, ueberschreiben);
                if (standardAnzahl) cancelMessage += ProcessAnzahlEtiketten("Standardanzahl", "Standardanzahl für Beleg und Lageretiketten", sqlClause, sqlParams, ueberschreiben);

                cancel = false;
                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare() { }

        // Hier wird das schnelle Einfügen und Aktualisieren vorgenommen
        private string ProcessAnzahlEtiketten(string field, string bereich, string sqlClause, object sqlParams, bool ueberschreiben)
        {
            // field is pasted into the SQL text as a column name, not bound as a parameter, so it
            // must be one of the count columns of abaArtikelEtikettenBerichtDrucker; bereich is
            // used only in the returned messages. The value written is always the Anzahl property
            // of sqlParams, and every statement skips rows whose Kto is not null.
            try
            {
                int result = 0;
                int resultInsert = 0;
                string strMessage = string.Empty;
                string sqlCommand = string.Empty;
                // UPDATE with SET followed by FROM and joins is the SQL Server form that lets the
                // shared WHERE clause filter on ELBELORArtikel columns while changing
                // abaArtikelEtikettenBerichtDrucker rows. Because _sqlUpdateFrom uses inner joins,
                // a row is updated only if its article, its variant and the matching article group
                // all exist.
                string sqlUpdateSet = " update abaArtikelEtikettenBerichtDrucker set " + field + " = @Anzahl ";

                // Überschreiben der Anzahl
                if (ueberschreiben)
                {
                    // Overwrite mode touches only rows where the column already has a value and
                    // inserts nothing, so articles without a row, and rows whose column is null,
                    // keep their state.
                    var sqlUpdateClause = " AND abaArtikelEtikettenBerichtDrucker." + field + " is not null " +
                                          " and abaArtikelEtikettenBerichtDrucker.Kto is null;";

                    // sql für das update im jeweiligen feld
                    sqlCommand = sqlUpdateSet + _sqlUpdateFrom + sqlClause + sqlUpdateClause;

                    // execute command
                    TraceLog.LogVerbose("MacroProcessGrundlagenAnzahlEtiketten SQL: " + sqlCommand);
                    result = GenericDeviceDapper.Execute((GenericDevice)Mandant.MainDevice, sqlCommand, sqlParams);
                    // Ausgabe-Meldung
                    strMessage += $"Es wurden {result} Datensätze im Bereich {bereich} geändert\n";
                }
                // Neue Artikel-Etiketten-Kombination einfügen
                else
                {
                    // The insert selects one row per article variant, and only for articles whose
                    // group joins on Artikelgruppe, Hauptartikelgruppe and Vaterartikelgruppe. It
                    // ends without a WHERE, so it relies on sqlClause to supply one before
                    // _sqlInsertClause appends its and-not-exists check against existing rows with
                    // a null Kto. All five count columns are inserted as null, so the update that
                    // follows picks up the new rows through its is null test.
                    sqlCommand = _sqlInsert + sqlClause + _sqlInsertClause;

                    // execute command
                    TraceLog.LogVerbose("MacroProcessGrundlagenAnzahlEtiketten SQL: " + sqlCommand);
                    resultInsert = GenericDeviceDapper.Execute((GenericDevice)Mandant.MainDevice, sqlCommand, sqlParams);
                    // Ausgabe-Meldung
                    strMessage += $"Es wurden {resultInsert} Datensätze im Bereich {bereich} eingefügt\n";

                    // This update takes only rows whose column is still null, so values already
                    // set, whether by hand or by an earlier run, are kept. Together with the
                    // insert before it, it fills both new rows and previously empty ones.
                    var sqlUpdateClause = " AND abaArtikelEtikettenBerichtDrucker." + field + " is null and abaArtikelEtikettenBerichtDrucker.Kto is null;";

                    // sql für das update im jeweiligen feld
                    sqlCommand = sqlUpdateSet + _sqlUpdateFrom + sqlClause + sqlUpdateClause;

                    // execute command
                    TraceLog.LogVerbose("MacroProcessGrundlagenAnzahlEtiketten SQL: " + sqlCommand);
                    result = GenericDeviceDapper.Execute((GenericDevice)Mandant.MainDevice, sqlCommand, sqlParams);
                    // Ausgabe-Meldung
                    strMessage += $"Es wurden {result} Datensätze im Bereich {bereich} geändert\n";
                }

                // The message has one line in overwrite mode and two lines otherwise (inserted
                // count, then changed count), each ending in a newline so the area reports stack
                // up in cancelMessage.
                return strMessage;
            }
            catch (Exception ex)
            {
                // Failures are logged here and rethrown, so the catch in Execute turns them into
                // the cancel message.
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        // SQL-Insert
        private string _sqlInsert = " insert into abaArtikelEtikettenBerichtDrucker (Mandant, Artikelnummer, AuspraegungID, Faktor, FaktorEK, FaktorVK, FaktorPPS, Standardanzahl) " +
                                    " select ELBELORArtikel.Mandant, ELBELORArtikel.Artikelnummer, ELBELORArtikelVarianten.AuspraegungID, null as Faktor, null as FaktorEK, null as FaktorVK, null as FaktorPPS, null as Standardanzahl " +
                                    " from ELBELORArtikel WITH (ReadUnCommitted)" +
                                    // ELBELORArtikelVarianten
                                    " inner JOIN ELBELORArtikelVarianten WITH (ReadUnCommitted)" +
                                    "   ON ELBELORArtikelVarianten.Mandant = ELBELORArtikel.Mandant" +
                                    "   AND ELBELORArtikelVarianten.Artikelnummer = ELBELORArtikel.Artikelnummer" +
                                    // ELBELORArtikelgruppen
                                    " inner JOIN ELBELORArtikelgruppen WITH (ReadUnCommitted)" +
                                    "   ON ELBELORArtikelgruppen.Mandant = ELBELORArtikel.Mandant" +
                                    "   AND ELBELORArtikelgruppen.Artikelgruppe = ELBELORArtikel.Artikelgruppe" +
                                    "   AND ELBELORArtikelgruppen.Hauptartikelgruppe = ELBELORArtikel.Hauptartikelgruppe" +
                                    "   AND ELBELORArtikelgruppen.Vaterartikelgruppe = ELBELORArtikel.Vaterartikelgruppe";
        // Einfüge-Clause
        private string _sqlInsertClause = " and not exists (select 1 from abaArtikelEtikettenBerichtDrucker with(readuncommitted) " +
                                          " where abaArtikelEtikettenBerichtDrucker.Mandant = ELBELORArtikel.Mandant " +
                                          " and abaArtikelEtikettenBerichtDrucker.Artikelnummer = ELBELORArtikel.Artikelnummer" +
                                          " and abaArtikelEtikettenBerichtDrucker.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID" +
                                          " and abaArtikelEtikettenBerichtDrucker.Kto is null)";

        // SQL-Update
        private string _sqlUpdateFrom = " FROM abaArtikelEtikettenBerichtDrucker WITH (ReadUnCommitted) " +
                                    // ELBELORArtikel
                                    "INNER JOIN ELBELORArtikel WITH (ReadUnCommitted) " +
                                    "  ON ELBELORArtikel.Mandant = abaArtikelEtikettenBerichtDrucker.Mandant " +
                                    "  AND ELBELORArtikel.Artikelnummer = abaArtikelEtikettenBerichtDrucker.Artikelnummer " +
                                    // ELBELORArtikelVarianten
                                    "INNER JOIN ELBELORArtikelVarianten WITH (ReadUnCommitted) " +
                                    "  ON ELBELORArtikelVarianten.Mandant = abaArtikelEtikettenBerichtDrucker.Mandant " +
                                    "  AND ELBELORArtikelVarianten.Artikelnummer = abaArtikelEtikettenBerichtDrucker.Artikelnummer " +
                                    "  AND ELBELORArtikelVarianten.AuspraegungID = abaArtikelEtikettenBerichtDrucker.AuspraegungID " +
                                    // ELBELORArtikelgruppen
                                    "INNER JOIN ELBELORArtikelgruppen WITH (ReadUnCommitted) " +
                                    "  ON ELBELORArtikelgruppen.Mandant = ELBELORArtikel.Mandant " +
                                    "  AND ELBELORArtikelgruppen.Artikelgruppe = ELBELORArtikel.Artikelgruppe" +
                                    "   AND ELBELORArtikelgruppen.Hauptartikelgruppe = ELBELORArtikel.Hauptartikelgruppe" +
                                    "   AND ELBELORArtikelgruppen.Vaterartikelgruppe = ELBELORArtikel.Vaterartikelgruppe";
    }
}
