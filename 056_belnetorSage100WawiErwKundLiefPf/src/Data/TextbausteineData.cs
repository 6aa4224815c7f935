/*
 * Builds and runs SQL on the Mandant's main device connection to fetch text blocks, placeholders,
 * user-defined document fields and reference-document texts for a Beleg. Each public Open...Reader
 * method hands off to a private ...SelectCommand builder and returns the open reader, which the
 * caller must read and dispose. Mandant, Sprache and Belegkennzeichen are bound as parameters.
 * Account numbers in the article query and in the lookups are inlined through
 * SqlStrings.ToSqlString. BelegTextbausteineKontoSelectCommand calls LookupKontokorrentGruppe
 * before binding, so the account group is known when its parameters are set. The two Get methods
 * read their rows straight into dictionaries.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Collections.Generic;
using System.Text;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class TextbausteineData
    {
        /// <summary>
        /// Datareader zum Selektieren von Textbausteinen von Artikel auf
        /// 1) Position
        /// 2) Kopf
        /// 3) Fuß
        /// </summary>
        /// <param name="man"></param>
        /// <param name="oBeleg"></param>
        /// <param name="sLanguage"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public static IGenericReader OpenArtikelTextbausteineReader(Mandant man, Beleg oBeleg, string sLanguage, Konstanten.TextbausteineKundenModes mode)
        {
            // The reader returns Text, TextHTML and TextRTF of the Klasse 2 text blocks assigned
            // to one account for this document type, ordered by Prio.
            return ArtikelTextbausteineSelectCommand(man, oBeleg, sLanguage, mode).ExecuteReader();
        }

        /// <summary>
        /// Datareader zum Selektieren von Textbausteinen (BelegKonto)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="oBeleg"></param>
        /// <param name="sLanguage"></param>
        /// <param name="mode"></param>
        /// <param name="quellen"></param>
        /// <returns></returns>
        public static IGenericReader OpenTextbausteineKontoReader(Mandant man, Beleg oBeleg, string sLanguage, Konstanten.TextbausteineKundenModes mode, Konstanten.TextBausteinQuellen quellen)
        {
            // The rows carry Text, TextHTML, TextRTF, Art and Prio. Which sources they come from
            // depends on quellen.
            return BelegTextbausteineKontoSelectCommand(man, oBeleg, sLanguage, mode, quellen).ExecuteReader();
        }

        /// <summary>
        /// Datareader zum Selektieren von benutzerdefinierten Feldern am Beleg (USysClassField)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="oBeleg"></param>
        /// <param name="sVariable"></param>
        /// <returns></returns>
        public static IGenericReader OpenBelegUserfieldsReader(Mandant man, Beleg oBeleg, string sVariable)
        {
            // Yields the rows whose combined 'Class - Field' text equals sVariable. Wert holds the
            // bare field name.
            return BelegUserfieldsSelectCommand(man, oBeleg, sVariable).ExecuteReader();
        }

        /// <summary>
        /// Datareader zum Selektieren von Belegtexten (BelegKopf, BelegFuß) des Referenzbeleges (BelId des Referenzbeleges im Beleg)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="oBeleg"></param>
        /// <returns></returns>
        public static IGenericReader OpenReferenzbelegTexteReader(Mandant man, Beleg oBeleg)
        {
            // Reads the head and foot texts of the document whose BelId is
            // beleg.HandleReferenzbeleg. An id that matches no document of this Mandant gives an
            // empty reader.
            return ReferenzbelegTexteSelectCommand(man, oBeleg).ExecuteReader();
        }

        /// <summary>
        /// Reads the Gruppe column of ELBELORKontokorrent for this account and Mandant. The
        /// condition is passed to Lookup as plain text without parameters, so the account number is
        /// quoted by SqlStrings.ToSqlString before it is appended.
        /// </summary>
        public static string LookupKontokorrentGruppe(Mandant man, string kto)
        {
            StringBuilder sbWhere = new StringBuilder();
            sbWhere.AppendFormat("Mandant = {0}", man.Id);
            sbWhere.AppendFormat(" AND Kto = {0}", SqlStrings.ToSqlString(kto));
            // Gruppe des Kontos ermitteln
            return man.MainDevice.GenericConnection.Lookup.GetString("Gruppe", "ELBELORKontokorrent", sbWhere.ToString(), "");
        }

        /// <summary>
        /// Same pattern as LookupKontokorrentGruppe, also narrowed by KtoArt, and it returns the
        /// Adresse column as Int32. Kto and KtoArt are both text values inlined into the condition,
        /// so both are quoted.
        /// </summary>
        public static int LookupKontokorrentAdresse(Mandant man, string kto, string ktoArt)
        {
            StringBuilder sbWhere = new StringBuilder();
            sbWhere.AppendFormat("Mandant = {0}", man.Id);
            sbWhere.AppendFormat(" AND Kto = {0}", SqlStrings.ToSqlString(kto));
            sbWhere.AppendFormat(" AND KtoArt = {0}", SqlStrings.ToSqlString(ktoArt));
            // ID der Adresse des Kontos ermitteln
            return man.MainDevice.GenericConnection.Lookup.GetInt32("Adresse", "ELBELORKontokorrent", sbWhere.ToString(), 0);
        }

        /// <summary>
        /// Ermittelt die Textbausteine anhand der Sprache 
        /// </summary>
        /// <param name="man">Mandanten-Objekt</param>
        /// <param name="sprache">kurze Sprachergänzung der Belegsprache (des Abrechnungskunde (RE-Kunde))</param>
        /// <returns>Liste der Textbausteine</returns>
        public static Dictionary<string, Textbaustein> GetTextbausteineKontoArtikelEmail(Mandant man, string sprache)
        {
            // All three filters are bound as parameters below, so the SQL text is the same on
            // every call.
            string sWhere = "ELBELORTextbausteine.Mandant = @Mandant";
            sWhere += " AND ELBELORTextbausteine.Sprache = @Sprache";
            sWhere += " AND ELBELORTextbausteine.Klasse = @Klasse";

            // The ORDER BY only fixes the reading order. The rows end up in a dictionary keyed by
            // Textbaustein, so callers find them by name.
            string sSql = "SELECT ELBELORTextbausteine.Textbaustein, ELBELORTextbausteine.Text, ELBELORTextbausteine.TextHTML, ELBELORTextbausteine.TextRTF"
                + " FROM ELBELORTextbausteine WITH (ReadUncommitted)"
                + " WHERE " + sWhere
                + " ORDER BY ELBELORTextbausteine.Textbaustein";

            IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sSql);
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("Sprache", typeof(string), sprache);
            // Klasse is fixed to KlasseKtoArtikelEmailTexte, so only the e-mail text blocks of
            // this module are read.
            cmd.AppendInParameter("Klasse", typeof(short), Konstanten.MailVersandTexte.KlasseKtoArtikelEmailTexte);

            // Keys keep the spelling stored in the Textbaustein column, and the dictionary
            // compares them case-sensitively, while the checks below ignore case. A row spelled
            // "ktoartikel - emailbetreff" is kept under that spelling, not under the constant's.
            Dictionary<string, Textbaustein> m_pTextbausteine = new Dictionary<string, Textbaustein>();

            using (IGenericReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    Textbaustein pTextbaustein = null;

                    // Only the subject and body names are kept. Every other Textbaustein of the
                    // same Mandant, Sprache and Klasse is read and dropped.
                    string textbaustein = reader.GetString("Textbaustein");
                    if (string.Equals(textbaustein, Konstanten.MailVersandTexte.TextbausteinKtoArtikelEmailBetreff, StringComparison.InvariantCultureIgnoreCase))
                    {
                        pTextbaustein = new Textbaustein(reader.GetString("Text"), reader.GetString("TextHTML"), reader.GetString("TextRTF"));
                        // Add throws ArgumentException if the same name comes back twice within
                        // this Mandant, Sprache and Klasse.
                        m_pTextbausteine.Add(textbaustein, pTextbaustein);
                    }

                    if (string.Equals(textbaustein, Konstanten.MailVersandTexte.TextbausteinKtoArtikelEmailText, StringComparison.InvariantCultureIgnoreCase))
                    {
                        pTextbaustein = new Textbaustein(reader.GetString("Text"), reader.GetString("TextHTML"), reader.GetString("TextRTF"));
                        m_pTextbausteine.Add(textbaustein, pTextbaustein);
                    }
                }
            }

            return m_pTextbausteine;
        }

        /// <summary>
        /// Ermittelt die Platzhalter anhand der Userdefinierten Konstante
        /// </summary>
        /// <param name="man">Mandanten-Objekt</param>
        /// <param name="klasse">Userdefinierte Konstante</param>
        /// <returns>Liste der Platzhalter</returns>
        public static Dictionary<string, string> GetTextbausteinePlatzhalter(Mandant man, short klasse)
        {
            // Klasse is the only filter. There is no Mandant or Sprache condition, so matching
            // rows of every Mandant are read.
            string sWhere = "ELBELORTextbausteinePlatzhalter.Klasse = @Klasse";

            string sSql = "SELECT ELBELORTextbausteinePlatzhalter.Platzhalter, ELBELORTextbausteinePlatzhalter.Wert"
                + " FROM ELBELORTextbausteinePlatzhalter WITH (ReadUncommitted)"
                + " WHERE " + sWhere
                + " ORDER BY ELBELORTextbausteinePlatzhalter.Platzhalter";

            IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sSql);
            cmd.AppendInParameter("Klasse", typeof(short), klasse);

            Dictionary<string, string> m_pTextbausteine = new Dictionary<string, string>();

            using (IGenericReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    // Platzhalter becomes the key and Wert the value. A Platzhalter that appears
                    // twice in the result makes Add throw ArgumentException.
                    m_pTextbausteine.Add(reader.GetString("Platzhalter"), reader.GetString("Wert"));
                }
            }

            return m_pTextbausteine;
        }

        #region Private Methoden

        /// <summary>
        /// Datareader zum Selektieren von Textbausteinen von Artikel auf
        /// 1) Position
        /// 2) Kopf
        /// 3) Fuß
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="sprache"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        private static IGenericCommand ArtikelTextbausteineSelectCommand(Mandant man, Beleg beleg, string sprache, Konstanten.TextbausteineKundenModes mode)
        {
            // Joins the account assignments to the text-block table for one account, one language
            // and the document's Kennzeichen, restricted to Klasse 2 and sorted by the
            // assignment's Prio.
            StringBuilder sSql;

            // Clausel-Teil 1
            StringBuilder sbClause1 = new StringBuilder();
            // Mandant, Sprache and Belegkennzeichen become parameters. Klasse 2 is written into
            // the text, so only text blocks of that Klasse can join.
            sbClause1.Append("ELBELORTextbausteine.Mandant = @Mandant");
            sbClause1.Append(" AND ELBELORTextbausteine.Sprache = @Sprache");
            sbClause1.Append(" AND ELBELORTextbausteine.Klasse = 2");
            sbClause1.Append(" AND abaTextbausteineKto.Belegkennzeichen = @Belegkennzeichen");

            // Where-Clausel
            StringBuilder sbWhere = new StringBuilder();
            // The switch picks the one account whose assignments count. Example: in
            // Rechnungsempfaenger mode on a VK document with VKRechnungsempfaenger "K2" and
            // A0Konto "K1", the filter is on 'K2'. If VKRechnungsempfaenger is empty or only
            // whitespace, the filter falls back to 'K1'. An EK document uses 'K1' in every case.
            switch (mode)
            {
                case Konstanten.TextbausteineKundenModes.TextbausteineKundenModeAuftraggeber:
                    // The account goes into the SQL as a quoted literal rather than a parameter,
                    // which is why it passes through SqlStrings.ToSqlString.
                    sbWhere.AppendFormat("abaTextbausteineKto.Kto = {0}", SqlStrings.ToSqlString(beleg.A0Konto));
                    break;
                case Konstanten.TextbausteineKundenModes.TextbausteineKundenModeRechnungsempfaenger:
                    if (beleg.Erfassungsart == VGWT.AM_ERFA_EK) // ist EK-Beleg, es wird immer der A0-Kunde angesprochen
                    {
                        sbWhere.AppendFormat("abaTextbausteineKto.Kto = {0}", SqlStrings.ToSqlString(beleg.A0Konto));
                    }
                    else if (!String.IsNullOrWhiteSpace(beleg.VKRechnungsempfaenger))
                    {
                        sbWhere.AppendFormat("abaTextbausteineKto.Kto = {0}", SqlStrings.ToSqlString(beleg.VKRechnungsempfaenger));
                    }
                    else
                    {
                        sbWhere.AppendFormat("abaTextbausteineKto.Kto = {0}", SqlStrings.ToSqlString(beleg.A0Konto));
                    }
                    break;
            }
            // If mode matches neither case, sbWhere stays empty and no Kto condition is added. The
            // query then returns the assignments of every account for this document type.
            if (sbWhere.Length > 0)
                sbClause1.AppendFormat(" AND {0}", sbWhere.ToString());

            sSql = new StringBuilder();

            sSql.Append("SELECT ELBELORTextbausteine.Text, ELBELORTextbausteine.TextHTML, ELBELORTextbausteine.TextRTF");
            // abaTextbausteineKto supplies Kto, Belegkennzeichen and Prio. Joining on Mandant and
            // Textbaustein brings in the text columns of ELBELORTextbausteine.
            sSql.Append(" FROM abaTextbausteineKto WITH (ReadUncommitted)");
            sSql.Append(" INNER JOIN ELBELORTextbausteine WITH (ReadUncommitted)");
            sSql.Append("  ON abaTextbausteineKto.Mandant = ELBELORTextbausteine.Mandant");
            sSql.Append("  AND abaTextbausteineKto.Textbaustein = ELBELORTextbausteine.Textbaustein");
            sSql.AppendFormat(" WHERE {0}", sbClause1.ToString());
            // Abschlussanweisungen
            sSql.Append(" ORDER BY abaTextbausteineKto.Prio");

            // Only three parameters are bound because the account is already part of the SQL text.
            IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sSql.ToString());
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("Sprache", typeof(string), sprache);
            cmd.AppendInParameter("Belegkennzeichen", typeof(string), beleg.Kennzeichen);

            return cmd;
        }

        /// <summary>
        /// Datareader zum Selektieren von Textbausteinen ([1] vom BelegKonto, [2] Stammdatenkonto, die in der BelegKonto-Defintion manuell eingegeben wurden, [3] die im Artikel zugeordnet wurden)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="sprache"></param>
        /// <param name="mode"></param>
        /// <param name="quellen"></param>
        /// <returns></returns>
        private static IGenericCommand BelegTextbausteineKontoSelectCommand(Mandant man, Beleg beleg, string sprache, Konstanten.TextbausteineKundenModes mode, Konstanten.TextBausteinQuellen quellen)
        {
            // Builds up to two SELECTs. sbFromBelnetor reads Klasse 1 text blocks assigned through
            // abaTextbausteineKto, filtered by document type, account group and account, each of
            // which also accepts the '*' wildcard. sbFromWawi reads the text blocks linked to the
            // document type in ELBELORTextbausteineBelegarten. quellen decides which of the two
            // are sent.
            StringBuilder sSql, sbFromWawi, sbFromBelnetor;

            // Gruppe des Kontos ermitteln
            string sKontoGruppe = LookupKontokorrentGruppe(man, beleg.A0Konto);

            // Clausel-Teil 1
            StringBuilder sbClause1 = new StringBuilder();
            // An assignment matches when it names this document type or '*', and this group or
            // '*'. The group starts as the one looked up for A0Konto and is replaced below when
            // the Rechnungsempfaenger's account is chosen.
            sbClause1.Append("ELBELORTextbausteine.Mandant = @Mandant");
            sbClause1.Append(" AND ELBELORTextbausteine.Sprache = @Sprache");
            sbClause1.Append(" AND ELBELORTextbausteine.Klasse = 1");
            sbClause1.Append(" AND (abaTextbausteineKto.Belegkennzeichen = @Belegkennzeichen OR abaTextbausteineKto.Belegkennzeichen = '*')");
            sbClause1.Append(" AND (abaTextbausteineKto.Gruppe = @Gruppe OR abaTextbausteineKto.Gruppe = '*')");

            // Clausel-Teil 2
            StringBuilder sbClause2 = new StringBuilder();
            // Same account choice as in ArtikelTextbausteineSelectCommand, but here the account is
            // bound through @A0Konto or @VKRechnungsempfaenger and widened by '*'. The emptiness
            // test on VKRechnungsempfaenger is Info.IsNullOrEmpty.
            switch (mode)
            {
                case Konstanten.TextbausteineKundenModes.TextbausteineKundenModeAuftraggeber:
                    sbClause2.Append("(abaTextbausteineKto.Kto = @A0Konto OR abaTextbausteineKto.Kto = '*')");
                    break;
                case Konstanten.TextbausteineKundenModes.TextbausteineKundenModeRechnungsempfaenger:
                    if (beleg.Erfassungsart == VGWT.AM_ERFA_EK)
                    {
                        sbClause2.Append("(abaTextbausteineKto.Kto = @A0Konto OR abaTextbausteineKto.Kto = '*')");
                    }
                    else if (!Info.IsNullOrEmpty(beleg.VKRechnungsempfaenger))
                    {
                        sbClause2.Append("(abaTextbausteineKto.Kto = @VKRechnungsempfaenger OR abaTextbausteineKto.Kto = '*')");
                        // The group has to follow the chosen account. Example: A0Konto K1 is in
                        // group G1 and VKRechnungsempfaenger K2 is in G2. @Gruppe becomes G2, so
                        // assignments for G2 or '*' match, and the G1 lookup made earlier is
                        // discarded.
                        sKontoGruppe = LookupKontokorrentGruppe(man, beleg.VKRechnungsempfaenger);
                    }
                    else
                    {
                        sbClause2.Append("(abaTextbausteineKto.Kto = @A0Konto OR abaTextbausteineKto.Kto = '*')");
                    }
                    break;
            }

            if (sbClause2.Length > 0)
                sbClause1.AppendFormat(" AND {0}", sbClause2.ToString());

            // Clausel-Teil 3
            StringBuilder sbClause3 = new StringBuilder();
            // The document-type source filters only on Mandant, Sprache, Klasse 1 and Belegart.
            // Account and group play no part there.
            sbClause3.Append("ELBELORTextbausteine.Mandant = @Mandant");
            sbClause3.Append(" AND ELBELORTextbausteine.Sprache = @Sprache");
            sbClause3.Append(" AND ELBELORTextbausteine.Klasse = 1");
            sbClause3.Append(" AND ELBELORTextbausteineBelegarten.Belegart = @Belegkennzeichen");

            sbFromBelnetor = new StringBuilder();

            // Both branches cast the three text columns to varchar(max) and select the same five
            // columns in the same order, as UNION requires. UNION also removes duplicate rows, so
            // a text block reached through both sources appears once only if Text, HTML, RTF, Art
            // and Prio are all equal.
            sbFromBelnetor.Append("SELECT CAST(ELBELORTextbausteine.\"Text\" as varchar(max)) as Text, CAST(ELBELORTextbausteine.TextHTML as varchar(max)) as TextHTML, CAST(ELBELORTextbausteine.TextRTF as varchar(max)) as TextRTF");
            sbFromBelnetor.Append(" , abaTextbausteineKto.Art, abaTextbausteineKto.Prio as Prio");
            sbFromBelnetor.Append(" FROM ELBELORTextbausteine WITH (ReadUncommitted)");
            sbFromBelnetor.Append(" INNER JOIN abaTextbausteineKto WITH (ReadUncommitted)");
            sbFromBelnetor.Append("  ON abaTextbausteineKto.Mandant = ELBELORTextbausteine.Mandant");
            sbFromBelnetor.Append("  AND abaTextbausteineKto.Textbaustein = ELBELORTextbausteine.Textbaustein");
            sbFromBelnetor.AppendFormat(" WHERE {0}", sbClause1.ToString());

            sbFromWawi = new StringBuilder();

            sbFromWawi.Append("SELECT CAST(ELBELORTextbausteine.\"Text\" as varchar(max)) as Text, CAST(ELBELORTextbausteine.TextHTML as varchar(max)) as TextHTML, CAST(ELBELORTextbausteine.TextRTF as varchar(max)) as TextRTF");
            // This source has no Prio of its own. The constant 99 sorts its rows after any
            // assignment row with a lower Prio.
            sbFromWawi.Append(" , ELBELORTextbausteineBelegarten.Art, 99 as Prio");
            sbFromWawi.Append(" FROM ELBELORTextbausteine WITH (ReadUncommitted)");
            sbFromWawi.Append(" INNER JOIN ELBELORTextbausteineBelegarten WITH (ReadUncommitted)");
            sbFromWawi.Append("  ON ELBELORTextbausteineBelegarten.Mandant = ELBELORTextbausteine.Mandant");
            sbFromWawi.Append("  AND ELBELORTextbausteineBelegarten.Textbaustein = ELBELORTextbausteine.Textbaustein");
            sbFromWawi.AppendFormat(" WHERE {0}", sbClause3.ToString());

            sSql = new StringBuilder();

            // OhneAuswahldialog and Artikelstamm have the same value as WawiUndBelnetor, so they
            // reach that case.
            switch (quellen)
            {
                case Konstanten.TextBausteinQuellen.Wawi:
                    sSql.Append(sbFromWawi);
                    break;
                case Konstanten.TextBausteinQuellen.Belnetor:
                    sSql.Append(sbFromBelnetor);
                    break;
                case Konstanten.TextBausteinQuellen.WawiUndBelnetor:
                    sSql.Append(sbFromWawi);
                    // Wawi is written first, but ORDER BY Prio applies to the combined result, so
                    // the order of the branches does not decide the row order.
                    sSql.Append(" UNION ");
                    sSql.Append(sbFromBelnetor);
                    break;
            }

            // Abschlussanweisungen
            sSql.Append(" ORDER BY Prio");

            // All six parameters are bound whichever branch was built. The SQL text refers only to
            // those it uses; for example, the Wawi-only query uses just Mandant, Sprache and
            // Belegkennzeichen.
            IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sSql.ToString());
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("Sprache", typeof(string), sprache);
            cmd.AppendInParameter("Belegkennzeichen", typeof(string), beleg.Kennzeichen);
            cmd.AppendInParameter("Gruppe", typeof(string), sKontoGruppe);
            cmd.AppendInParameter("A0Konto", typeof(string), beleg.A0Konto);
            cmd.AppendInParameter("VKRechnungsempfaenger", typeof(string), beleg.VKRechnungsempfaenger);

            return cmd;
        }

        /// <summary>
        /// Datareader zum Selektieren von benutzerdefinierten Feldern am Beleg (USysClassField)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="sVariable"></param>
        /// <returns></returns>
        private static IGenericCommand BelegUserfieldsSelectCommand(Mandant man, Beleg beleg, string sVariable)
        {
            // Platzhalter is built as Class + ' - ' + Field. Example: Class 'VKBeleg' and Field
            // 'USER_X' give 'VKBeleg - USER_X'. The same expression is compared with @Variable, so
            // sVariable has to be in that form.
            StringBuilder sSql = new StringBuilder();

            // Clausel-Teil 1
            sSql.Append(" SELECT (USysClassFields.Class + ' - ' + USysClassFields.Field) AS Platzhalter");
            // Klasse is the constant 0 in every row, so the ORDER BY in effect sorts by
            // Platzhalter alone.
            sSql.Append(" , 0 AS Klasse");
            sSql.Append(" , USysClassFields.Field AS Wert");
            sSql.Append(" FROM USysClassFields");

            // EK documents search the EKBeleg class, and every other Erfassungsart searches
            // VKBeleg.
            if (beleg.Erfassungsart == VGWT.AM_ERFA_EK)
                sSql.Append(" WHERE USysClassFields.Class = 'EKBeleg'");
            else
                sSql.Append(" WHERE USysClassFields.Class = 'VKBeleg'");

            sSql.Append(" AND (USysClassFields.Class + ' - ' + USysClassFields.Field) = @Variable");

            // Abschlussanweisungen
            sSql.Append(" ORDER BY Klasse, Platzhalter");

            IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sSql.ToString());
            cmd.AppendInParameter("Variable", typeof(string), sVariable);

            return cmd;
        }

        /// <summary>
        /// Datareader zum Selektieren von Belegtexten (BelegKopf, BelegFuß) des Referenzbeleges (BelId des Referenzbeleges im Beleg)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <returns></returns>
        private static IGenericCommand ReferenzbelegTexteSelectCommand(Mandant man, Beleg beleg)
        {
            StringBuilder sSql = new StringBuilder();

            // Both document tables have these six column names, so one SELECT list serves either
            // table.
            sSql.Append("SELECT Fusstext, FusstextHTML, FusstextRTF, Kopftext, KopftextHTML, KopftextRTF");

            // Here VK is the tested case, and every other Erfassungsart reads KHKEKBelege. This is
            // the reverse of the EK test in BelegUserfieldsSelectCommand.
            if (beleg.Erfassungsart == VGWT.AM_ERFA_VK)
                sSql.Append(" FROM KHKVKBelege");
            else
                sSql.Append(" FROM KHKEKBelege");

            sSql.Append(" WHERE Mandant = @Mandant AND BelId = @BelId");

            IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sSql.ToString());
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            // HandleReferenzbeleg is bound as the int BelId and is used together with the Mandant.
            cmd.AppendInParameter("BelId", typeof(int), beleg.HandleReferenzbeleg);

            return cmd;
        }

        #endregion
    }
}
