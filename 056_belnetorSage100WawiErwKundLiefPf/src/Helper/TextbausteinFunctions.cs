/*
 * Inserts text blocks into a Wawi Beleg and resolves bracketed placeholders in them. Article
 * blocks become new text positions, skipping any whose text already appears in a text position.
 * Account blocks are merged into the header and footer texts in plain, HTML and RTF form, with the
 * Beleg's previous text appended after them. Reference-document texts are appended to whatever the
 * header and footer already hold. SetKopfUndFusstext clears all six texts first and then combines
 * these paths according to the dialog choice. Every block text goes through
 * ErsetzePlatzhalterBeleg, which fills user-field placeholders first and hands the rest to
 * BelegTexte.ErsetzePlatzhalter.
 */
namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper
{
    using belnetor.Sage100.Integration.Logging;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Wawi.BelegBasic;
    using Renlarex.OfficeLine.Wawi.Tools;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Renlarex.OfficeLine.Wawi.BelegEngine;
    using Konstanten = belnetor.Sage100.Wawi.ErwKundLiefPflege.Konstanten;
    using Data = Renlarex.OfficeLine.Data.Entities.Main;
    using Engine = Renlarex.OfficeLine.Engine;
    using Shared = Renlarex.OfficeLine.Shared;
    using FileData = Renlarex.OfficeLine.Data.Entities.File;
    using Helper = Renlarex.OfficeLine.Wawi.Tools;
    using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
    using belnetor.Sage100.Wawi.ErwKundLiefPflege.Properties;
    using System.Text;
    using System.Data;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic;

    /// <summary>
    /// Funktionen zur Verarbeitung von Textbausteinen in einem WawiBeleg
    /// </summary>
    public static class TextbausteinFunctions
    {
        /// <summary>
        /// Setzt den Textkörper mit Htmltag
        /// </summary>
        public static string AddHtmlTagToString(string text)
        {
            // Delegates to BelegFunctions. The result is used wherever a block or an old text has
            // only plain text but HTML is needed.
            return BelegFunctions.AddHtmlTagToString(text);
        }

        /// <summary>
        /// Gibt den BearbeitunsMode des Kunden zurueck
        /// </summary>
        public static Konstanten.TextbausteineKundenModes GetTextbausteineKundenMode()
        {
            // A fixed value, so every reader query and the salutation choice in
            // ErsetzePlatzhalterBeleg get the Auftraggeber mode.
            return Konstanten.TextbausteineKundenModes.TextbausteineKundenModeAuftraggeber;
        }

        #region Artikel

        /// <summary>
        /// Reads the article text blocks for the Beleg's language and removes those whose plain
        /// text equals the Langtext of an existing text position, ignoring case. It appends each
        /// remaining block as a new text position with placeholders resolved in all three formats,
        /// then recalculates. Any failure is logged and rethrown as OfficeLineException 25020 with
        /// a resource message.
        /// </summary>
        public static void AddArtikelTextbausteine(Engine.Mandant man, Beleg beleg)
        {
            try
            {
                string sprache = beleg.Sprache;

                // A Beleg without a language falls back to the Mandant's default language for the
                // query.
                if (string.IsNullOrWhiteSpace(sprache))
                    sprache = ConversionHelper.ToString(man.PropertyManager.PropertiesAllUsers.Sprache);

                IList<string> tbVorhanden = new List<string>();

                // Only text positions count as already present, so the same text in an article
                // position's Langtext does not block insertion.
                foreach (var ls in beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Belegposition_Text))
                    tbVorhanden.Add(ls.Langtext);

                IList<Textbaustein> tbAlle = new List<Textbaustein>();
                IList<Textbaustein> tbZuVerwenden = new List<Textbaustein>();

                Konstanten.TextbausteineKundenModes kundenMode = GetTextbausteineKundenMode();

                using (Renlarex.OfficeLine.Data.IGenericReader reader = TextbausteineData.OpenArtikelTextbausteineReader(man, beleg, sprache, kundenMode))
                {
                    // With no blocks the method leaves before Calculate, so the Beleg is not
                    // recalculated.
                    if (!reader.HasRows)
                        return;

                    while (reader.Read())
                    {
                        Textbaustein tb = new Textbaustein(reader.GetString("Text"),
                            reader.GetString("TextHTML"),
                            reader.GetString("TextRTF"));

                        tbAlle.Add(tb);
                        // Both lists are filled in the same order, so an index in tbAlle points to
                        // the same block in tbZuVerwenden until something is removed.
                        tbZuVerwenden.Add(tb.Clone());
                    }
                }

                int count = tbAlle.Count - 1;
                int count2;

                // Walks backwards so RemoveAt(count) never shifts entries that are still to be
                // checked. Example: blocks [A,B,C] with B present. Count 2 (C) keeps C, count 1
                // (B) removes index 1, and count 0 (A) still hits A, leaving [A,C].
                for (; count >= 0; count += -1)
                {
                    count2 = tbVorhanden.Count - 1;
                    for (; count2 >= 0; count2 += -1)
                    {
                        if (string.Equals(tbVorhanden[count2], tbAlle[count].Text, StringComparison.InvariantCultureIgnoreCase))
                        {
                            tbZuVerwenden.RemoveAt(count);
                            break;
                        }
                    }
                }

                // Every block in tbAlle whose text matches a remaining entry is inserted once.
                foreach (Textbaustein textbaustein in tbAlle)
                {
                    // Breaks after the first match, so each entry in tbAlle adds at most one
                    // position. Two identical blocks that are both absent from the Beleg still
                    // produce two positions.
                    for (int i = 0; i < tbZuVerwenden.Count; i++)
                    {
                        if (string.Equals(textbaustein.Text, tbZuVerwenden[i].Text, StringComparison.InvariantCultureIgnoreCase))
                        {
                            BelegPosition belegPos = new BelegPosition(beleg);

                            // The position must be initialized as a text type before its long
                            // texts are set.
                            belegPos.Initialize((Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Belegposition_Text));

                            belegPos.Langtext = ErsetzePlatzhalterBeleg(man, textbaustein.Text, beleg);
                            belegPos.LangtextHtml = ErsetzePlatzhalterBeleg(man, textbaustein.TextHtml, beleg);
                            belegPos.LangtextRtf = ErsetzePlatzhalterBeleg(man, textbaustein.TextRtf, beleg);

                            beleg.Positionen.Add(belegPos);

                            belegPos = null;
                            break;
                        }
                    }
                }

                tbAlle.Clear();
                tbZuVerwenden.Clear();
                tbVorhanden.Clear();

                // Runs only after all positions have been added, so totals and numbering cover the
                // new text positions.
                beleg.Calculate(false);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                var message = string.Format(Resources.Textbausteine_einfuegen_ehlgeschlagen_X0, ex.Message);
                TraceLog.Logger.Error(message);
                // Uses the same code 25020 as the license warnings, with the original message
                // included.
                throw new Shared.OfficeLineException(25020, message);
            }
        }
        #endregion

        #region Konto

        /// <summary>
        /// Merges the account's text blocks into the header and footer. If the license check fails,
        /// it only appends warnings and returns. Otherwise it builds new header and footer texts
        /// from blocks with Art 1 and Art 2 and replaces the Beleg's texts with them. It then
        /// appends the previous texts after a line break. Exceptions are logged and rethrown
        /// unchanged.
        /// </summary>
        public static void AddBelegTextbausteineKto(Engine.Mandant man, Beleg beleg, Konstanten.TextBausteinQuellen quellen)
        {
            try
            {
                var applicationState = new Shared.ApplicationStateInfo();

                if (!BasicFunctions.Lizenzpruefung(man, true, applicationState))
                {
                    // The license state's warnings are appended whether or not the check passes,
                    // but only a failure stops the method.
                    if (applicationState.Count > 0)
                        beleg.Errors.AppendWarning(25020, applicationState.GetDescriptionSummary());

                    return;
                }
                else if (applicationState.Count > 0)
                    beleg.Errors.AppendWarning(25020, applicationState.GetDescriptionSummary());

                string sprache = beleg.Sprache;

                if (string.IsNullOrWhiteSpace(sprache))
                    sprache = ConversionHelper.ToString(man.PropertyManager.PropertiesAllUsers.Sprache);

                string sKopf = string.Empty;
                string sFuss = string.Empty;
                string sKopfhtml = string.Empty;
                string sFusshtml = string.Empty;
                string sKopfrtf = string.Empty;
                string sFussrtf = string.Empty;
                bool KopftextHtmlEmpty = false;
                bool FusstextHtmlEmpty = false;
                bool IsRichtextKopf = false;
                bool IsRichtextFuss = false;

                // Rich text starts as whatever the Beleg already uses; blocks below can only
                // switch it on.
                if (beleg.KopftextIstRichtext)
                    IsRichtextKopf = true;
                if (beleg.FusstextIstRichtext)
                    IsRichtextFuss = true;

                Konstanten.TextbausteineKundenModes kundenMode = GetTextbausteineKundenMode();
                string tmpText;
                string tmpHtml;
                string tmpRtf;

                using (Renlarex.OfficeLine.Data.IGenericReader reader = TextbausteineData.OpenTextbausteineKontoReader(man, beleg, sprache, kundenMode, quellen))
                {
                    // With no blocks the Beleg's texts stay exactly as they were, including the
                    // old text that is otherwise moved to the end.
                    if (!reader.HasRows)
                        return;

                    while (reader.Read())
                    {
                        tmpText = reader.GetString("Text");
                        tmpHtml = reader.GetString("TextHTML");
                        tmpRtf = reader.GetString("TextRTF");


                        // A row with empty plain text is skipped completely, even if it has HTML
                        // or RTF.
                        if (!Info.IsNullOrEmpty(tmpText))
                        {
                            tmpText = ErsetzePlatzhalterBeleg(man, tmpText, beleg);

                            if (!Info.IsNullOrEmpty(tmpHtml))
                            {
                                // A block with its own HTML makes its section rich text. Blocks
                                // with an Art other than 1 or 2 are processed but never added to
                                // either text.
                                switch (reader.GetInt16("Art"))
                                {
                                    case 1: // Kopf
                                        IsRichtextKopf = true;
                                        break;
                                    case 2: // Fuss
                                        IsRichtextFuss = true;
                                        break;
                                    default:
                                        break;
                                }
                               
                                tmpHtml = ErsetzePlatzhalterBeleg(man, tmpHtml, beleg);
                                // RTF is resolved only when HTML exists; without HTML the RTF
                                // value is not used below.
                                tmpRtf = ErsetzePlatzhalterBeleg(man, tmpRtf, beleg);
                            }

                            switch (reader.GetInt16("Art"))
                            {
                                case 1: // Kopf

                                    // A second block for the same section sets KopftextHtmlEmpty,
                                    // so the RTF is later rebuilt from the joined HTML rather than
                                    // taken from concatenated RTF pieces.
                                    if (!Info.IsNullOrEmpty(sKopf))
                                    {
                                        sKopf += Environment.NewLine;
                                        sKopfhtml += Environment.NewLine;
                                        KopftextHtmlEmpty = true;
                                    }

                                    sKopf += tmpText;

                                    if (Info.IsNullOrEmpty(tmpHtml))
                                    {
                                        // A plain-only block gets HTML built from its text but no
                                        // RTF piece, and the flag forces RTF to be rebuilt from
                                        // HTML.
                                        string HtmlText = TextbausteinFunctions.AddHtmlTagToString(tmpText);
                                        sKopfhtml += HtmlText;
                                        KopftextHtmlEmpty = true;
                                    }
                                    else
                                    {
                                        sKopfhtml += tmpHtml;
                                        sKopfrtf += tmpRtf;
                                    }
                                    break;
                                case 2: // Fuss
                                    // Same joining rules as the header, using the footer
                                    // accumulators and FusstextHtmlEmpty.
                                    if (!Info.IsNullOrEmpty(sFuss))
                                    {
                                        sFuss += Environment.NewLine;
                                        sFusshtml += Environment.NewLine;
                                        FusstextHtmlEmpty = true;
                                    }

                                    sFuss += tmpText;
                                    if (Info.IsNullOrEmpty(tmpHtml))
                                    {
                                        string HtmlText = TextbausteinFunctions.AddHtmlTagToString(tmpText);
                                        sFusshtml += HtmlText;
                                        FusstextHtmlEmpty = true;
                                    }
                                    else
                                    {
                                        sFusshtml += tmpHtml;
                                        sFussrtf += tmpRtf;
                                    }
                                    break;
                            }
                        }
                    }
                }

                // Keeps the previous texts so they can be appended after the new blocks below.
                string tmpKopfText = beleg.Kopftext;
                string tmpKopfHtml = beleg.KopftextHtml;
                string tmpKopfRtf = beleg.KopftextRtf;

                string tmpFussText = beleg.Fusstext;
                string tmpFussHtml = beleg.FusstextHtml;
                string tmpFussRtf = beleg.FusstextRtf;

                // All six texts are emptied before the new values are assigned, so no old format
                // survives where a new one is missing.
                beleg.Kopftext = "";
                beleg.KopftextHtml = "";
                beleg.KopftextRtf = "";

                beleg.Fusstext = "";
                beleg.FusstextHtml = "";
                beleg.FusstextRtf = "";

                beleg.Kopftext = sKopf;
                beleg.Fusstext = sFuss;

                // Without rich text the HTML and RTF are blanked, even if blocks supplied HTML for
                // another section.
                if (IsRichtextKopf)
                {
                    beleg.KopftextHtml = sKopfhtml;
                    // sKopfrtf is used only when exactly one header block came in and it had its
                    // own HTML. In every other case the RTF is converted from the HTML.
                    if (KopftextHtmlEmpty)
                        beleg.KopftextRtf = ConversionHelper.HtmlToRtf(beleg.KopftextHtml);
                    else
                        beleg.KopftextRtf = sKopfrtf;
                }
                else
                {
                    beleg.KopftextHtml = "";
                    beleg.KopftextRtf = "";
                }

                if (IsRichtextFuss)
                {
                    beleg.FusstextHtml = sFusshtml;
                    if (FusstextHtmlEmpty)
                        beleg.FusstextRtf = ConversionHelper.HtmlToRtf(beleg.FusstextHtml);
                    else
                        beleg.FusstextRtf = sFussrtf;
                }
                else
                {
                    beleg.FusstextHtml = "";
                    beleg.FusstextRtf = "";
                }

                KopftextHtmlEmpty = false;
                FusstextHtmlEmpty = false;

                // The previous header text goes after the new blocks on a new line. If no header
                // block was found, the result starts with that line break, for example
                // "\r\nHallo".
                if (!Info.IsNullOrEmpty(tmpKopfText))
                {
                    // The old header was plain but the section is now rich text, so its HTML is
                    // built from the old plain text and appended below.
                    if (Info.IsNullOrEmpty(tmpKopfHtml) & IsRichtextKopf)
                    {
                        tmpKopfHtml = TextbausteinFunctions.AddHtmlTagToString(tmpKopfText);
                        tmpKopfRtf = ConversionHelper.HtmlToRtf(tmpKopfHtml);
                    }
                    else if (!Info.IsNullOrEmpty(tmpKopfHtml) && !IsRichtextKopf)
                    {
                        beleg.KopftextHtml = TextbausteinFunctions.AddHtmlTagToString(beleg.Kopftext);
                        beleg.KopftextRtf = ConversionHelper.HtmlToRtf(beleg.KopftextHtml);
                    }

                    tmpKopfText = Environment.NewLine + tmpKopfText;
                    beleg.Kopftext = beleg.Kopftext + tmpKopfText;

                    // Uses non-short-circuit operators on simple checks. Whenever HTML is
                    // appended, the RTF is regenerated from the whole combined HTML.
                    if (!Info.IsNullOrEmpty(tmpKopfHtml) | IsRichtextKopf)
                    {
                        tmpKopfHtml = Environment.NewLine + tmpKopfHtml;
                        beleg.KopftextHtml = beleg.KopftextHtml + tmpKopfHtml;
                        beleg.KopftextRtf = ConversionHelper.HtmlToRtf(beleg.KopftextHtml);
                    }
                }

                // Same append rules as the header, applied to the previous footer text.
                if (!Info.IsNullOrEmpty(tmpFussText))
                {
                    if (Info.IsNullOrEmpty(tmpFussHtml) & IsRichtextFuss)
                    {
                        tmpFussHtml = TextbausteinFunctions.AddHtmlTagToString(tmpFussText);
                        tmpFussRtf = ConversionHelper.HtmlToRtf(tmpFussHtml);
                    }
                    else if (!Info.IsNullOrEmpty(tmpFussHtml) && !IsRichtextFuss)
                    {
                        beleg.FusstextHtml = TextbausteinFunctions.AddHtmlTagToString(beleg.Fusstext);
                        beleg.FusstextRtf = ConversionHelper.HtmlToRtf(beleg.FusstextHtml);
                    }

                    tmpFussText = Environment.NewLine + tmpFussText;
                    beleg.Fusstext = beleg.Fusstext + tmpFussText;

                    if (!Info.IsNullOrEmpty(tmpFussHtml) | IsRichtextFuss)
                    {
                        tmpFussHtml = Environment.NewLine + tmpFussHtml;
                        beleg.FusstextHtml = beleg.FusstextHtml + tmpFussHtml;
                        beleg.FusstextRtf = ConversionHelper.HtmlToRtf(beleg.FusstextHtml);
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Rethrows the original exception after logging, so the stack trace and type reach
                // the caller unchanged.
                throw;
            }
        }

        /// <summary>
        /// Passes the same license gate as AddBelegTextbausteineKto, then empties all six header
        /// and footer texts so that each choice starts from blank. "Keine" leaves them empty, and
        /// any value not listed reads only the standard texts. With UebernahmeAusVorbeleg, the
        /// reference texts are read first and the account blocks are added afterwards. As a result,
        /// the account blocks end up in front and the reference text follows after a line break.
        /// </summary>
        public static void SetKopfUndFusstext(Engine.Mandant man, Beleg beleg, Konstanten.TextBausteinAuswahldialogResults auswahl, Konstanten.TextBausteinQuellen quellen)
        {
            try
            {
                var applicationState = new Shared.ApplicationStateInfo();

                if (!BasicFunctions.Lizenzpruefung(man, true, applicationState))
                {
                    if (applicationState.Count > 0)
                        beleg.Errors.AppendWarning(25020, applicationState.GetDescriptionSummary());
                    return;
                } 
                else if (applicationState.Count > 0)
                    beleg.Errors.AppendWarning(25020, applicationState.GetDescriptionSummary());

                beleg.Fusstext = "";
                beleg.FusstextHtml = "";
                beleg.FusstextRtf = "";
                beleg.Kopftext = "";
                beleg.KopftextHtml = "";
                beleg.KopftextRtf = "";

                switch (auswahl)
                {
                    case Konstanten.TextBausteinAuswahldialogResults.Keine:
                        break;
                    case Konstanten.TextBausteinAuswahldialogResults.StandardUndUebernahmeAusVorbeleg:
                        // The standard texts are read first, so the reference texts are appended
                        // after them with a line break.
                        beleg.ReadStandardTexte(true);
                        TextbausteinFunctions.ReadTexteFromReferenzBeleg(man, beleg);
                        break;
                    case Konstanten.TextBausteinAuswahldialogResults.UebernahmeAusVorbeleg:
                        TextbausteinFunctions.ReadTexteFromReferenzBeleg(man, beleg);
                        TextbausteinFunctions.AddBelegTextbausteineKto(man, beleg, quellen);
                        break;
                    default:
                        beleg.ReadStandardTexte(true);
                        break;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Liest Beleg Textbausteine aus Vorbelegbeleg aus
        /// </summary>
        /// <param name="beleg">Targetbeleg</param>
        public static void ReadTexteFromReferenzBeleg(Engine.Mandant man, Beleg beleg)
        {
            // Only the first row of the reader is used; with no row the Beleg is left unchanged.
            using (Renlarex.OfficeLine.Data.IGenericReader reader = TextbausteineData.OpenReferenzbelegTexteReader(man, beleg))
            {
                if (reader.Read())
                {
                    // Trennzeichen
                    if (!Info.IsNullOrEmpty(beleg.Kopftext))
                        beleg.Kopftext += Environment.NewLine;
                    if (!Info.IsNullOrEmpty(beleg.KopftextHtml))
                        beleg.KopftextHtml += Environment.NewLine;
                    if (!Info.IsNullOrEmpty(beleg.KopftextRtf))
                        beleg.KopftextRtf += Environment.NewLine;
                    if (!Info.IsNullOrEmpty(beleg.Fusstext))
                        beleg.Fusstext += Environment.NewLine;
                    if (!Info.IsNullOrEmpty(beleg.FusstextHtml))
                        beleg.FusstextHtml += Environment.NewLine;
                    if (!Info.IsNullOrEmpty(beleg.FusstextRtf))
                        beleg.FusstextRtf += Environment.NewLine;

                    // Each representation is appended to itself, so HTML and RTF keep whatever the
                    // document held before plus a line break; two RTF texts are rebuilt from HTML.
                    beleg.Kopftext += reader.GetString("Kopftext");
                    beleg.KopftextHtml += reader.GetString("KopftextHTML");
                    // RTF is appended directly only when one side is empty. Example: the Beleg has
                    // RTF "R1" and the reference has "R2", so the RTF becomes a conversion of the
                    // combined HTML. If the Beleg's RTF is empty, it simply becomes "R2".
                    if (Info.IsNullOrEmpty(beleg.KopftextRtf) || Info.IsNullOrEmpty(reader.GetString("KopftextRTF")))
                        beleg.KopftextRtf += reader.GetString("KopftextRTF");
                    else
                        beleg.KopftextRtf = ConversionHelper.HtmlToRtf(beleg.KopftextHtml);
                    beleg.Fusstext += reader.GetString("Fusstext");
                    beleg.FusstextHtml += reader.GetString("FusstextHTML");
                    if (Info.IsNullOrEmpty(beleg.FusstextRtf) || Info.IsNullOrEmpty(reader.GetString("FusstextRTF")))
                        beleg.FusstextRtf += reader.GetString("FusstextRTF");
                    else
                        beleg.FusstextRtf = ConversionHelper.HtmlToRtf(beleg.FusstextHtml);
                }
            }
        }

        #endregion

        #region Platzhalter

        /// <summary>
        /// Resolves bracketed names in the text in two stages. Each name is first looked up as a
        /// user field, and a hit replaces the bracketed token with the field's value. After that, a
        /// letter salutation is determined and BelegTexte.ErsetzePlatzhalter resolves the remaining
        /// placeholders using the account, an account type, and that salutation.
        /// </summary>
        private static string ErsetzePlatzhalterBeleg(Engine.Mandant man, string text, Beleg beleg)
        {
            string ret = string.Empty;

            try
            {
                string vString = text;
                int InStrPos;
                int lInStrPos = 0;
                int InStrPosRechts;
                string sPart;
                string sReplaceString;
                string sPlaceholder;
                
                while (true)
                {
                    bool breakKlammer = false;
                    sReplaceString = "";
                    // InStr is 1-based and returns 0 when nothing is found. The search resumes
                    // after the last "[" that was handled, so a name that is not a user field
                    // stays in the text and is stepped over.
                    if (lInStrPos <= 0)
                        InStrPos = Strings.InStr(vString, "[", CompareMethod.Binary);
                    else
                        InStrPos = Strings.InStr(lInStrPos + 1, vString, "[", CompareMethod.Binary);
                    if (InStrPos <= 0)
                    {
                        break;
                    }
                    else
                    {
                        // Gives the length of the name between the brackets. Example: "Sehr
                        // [Name]" has "[" at 6 and "]" at 11, so the length is 11-6-1=4 and Mid
                        // returns "Name". A missing "]" gives a negative length and ends the loop.
                        InStrPosRechts = Strings.InStr(InStrPos, vString, "]", CompareMethod.Binary) - InStrPos - 1;
                        if (InStrPosRechts < 0)
                            break;
                        sPart = Strings.Mid(vString, InStrPos + 1, InStrPosRechts);
                        lInStrPos = InStrPos;
                        //keine Klammern mehr
                        if (InStrPosRechts == 0)
                        {
                            // An empty "[]" ends the loop, so no user-field placeholder after it
                            // is resolved here; the later stage still sees them.
                            break;
                        }

                        using (Renlarex.OfficeLine.Data.IGenericReader tmpReader = TextbausteineData.OpenBelegUserfieldsReader(man, beleg, sPart))
                        {
                             if (tmpReader.Read())
                             {
                                breakKlammer = true;

                                sPlaceholder = tmpReader.GetString("Wert");
                                Engine.UserDefinedField actUserfield = null;
                                try
                                {
                                    // The indexer may throw for an unknown field name. This is
                                    // swallowed, and the token is then replaced with an empty
                                    // string because breakKlammer is already true.
                                    actUserfield = beleg.UserProperties[sPlaceholder];
                                }
                                catch
                                { }
                                if (actUserfield != null)
                                {
                                    if (actUserfield.Typ == Engine.UserDefinedFieldType.Datum)
                                    {
                                        // A date field that holds no valid date is written as the
                                        // OLE Automation base date instead of being left empty.
                                        if (DateTimeHelper.IsValidDate(actUserfield.Value))
                                            sReplaceString = ConversionHelper.ToString(ConversionHelper.ToDateTime(actUserfield.Value));
                                        else
                                            sReplaceString = ConversionHelper.ToString(DateTime.FromOADate(0));
                                    }
                                    else
                                        sReplaceString = ConversionHelper.ToString(actUserfield.Value);
                                }
                            }
                        }

                        if (breakKlammer)
                        {
                            // After the replacement, the next search starts one character after
                            // this token's former position, which scans the inserted value from
                            // its second character on.
                            vString = vString.CustomReplace(sReplaceString, "[" + sPart + "]");
                        }
                        continue;
                    }
                }
                Konstanten.TextbausteineKundenModes kundenMode = GetTextbausteineKundenMode();

                // For a customer complaint, the salutation comes from the A1 address if one is
                // set. Otherwise it comes from the address of the A0 account, looked up with type
                // "K".
                if (beleg.Erfassungsart == Renlarex.OfficeLine.Wawi.Tools.Konstanten.Erfassungsart.WawiErfassungsartDebitorenreklamation)
                {
                    int reKontoId = TextbausteineData.LookupKontokorrentAdresse(man, beleg.A0Konto, "K");

                    if(!Info.IsNullOrEmpty(beleg.A1AdressNummer))
                        ret = Helper.AdressHelper.GetBriefanrede(man, beleg.A1AdressNummer);
                    else        
                        ret = Helper.AdressHelper.GetBriefanrede(man, reKontoId);
                }
                else
                {
                    switch (kundenMode)
                    {
                        case belnetor.Sage100.Wawi.ErwKundLiefPflege.Konstanten.TextbausteineKundenModes.TextbausteineKundenModeAuftraggeber:
                            ret = Helper.AdressHelper.GetBriefanrede(man, beleg.VKA0AdressNummer);
                            break;
                        case belnetor.Sage100.Wawi.ErwKundLiefPflege.Konstanten.TextbausteineKundenModes.TextbausteineKundenModeRechnungsempfaenger:

                            if(!Info.IsNullOrEmpty(beleg.A1AdressNummer))
                                ret = Helper.AdressHelper.GetBriefanrede(man, beleg.A1AdressNummer);
                            else
                                ret = Helper.AdressHelper.GetBriefanrede(man, beleg.VKA0AdressNummer);
                            break;
                    }
                }

                // The complaint case passes account type "K" and every other case passes "D",
                // matching the lookup above.
                if (beleg.Erfassungsart == Renlarex.OfficeLine.Wawi.Tools.Konstanten.Erfassungsart.WawiErfassungsartDebitorenreklamation)
                    vString = BelegTexte.ErsetzePlatzhalter(man, vString, beleg, beleg.A0Konto, "K", ret, "", "", "");
                else
                    vString = BelegTexte.ErsetzePlatzhalter(man, vString, beleg, beleg.A0Konto, "D", ret, "", "", "");

                return vString;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
		
		/// <summary>
		/// Resolves placeholders for an account-article e-mail. It loads a table of keywords and
		/// maps each bracketed name, ignoring case, to an internal field of the position, its Beleg
		/// or the account-article record. Each resolved token is replaced and the scan restarts at
		/// the start of the text. The first name that is unknown or unmapped logs one warning and
		/// ends the scan, so that token and every one after it stay in the text. Example: "[X]
		/// [BelegPosition_Artikelnummer]" with X unknown comes back unchanged.
		/// </summary>
		public static string ErsetzePlatzhalterKontoArtikelEmail(Renlarex.OfficeLine.Engine.Mandant man, string text, BelegPosition pos, belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities.KontoArtikelItem kontoArtikel)
        {
            try
            {
	            string platzhalter;
                string vString = text;
                int InStrPos;
                int lInStrPosRechts;
                string sReplaceString;

                // Keys are the placeholder texts that may appear in brackets; values are the
                // internal field names used in the switch below.
                var keywords = TextbausteineData.GetTextbausteinePlatzhalter(man, 30042);
                while (true)
                {
                    // Always searches from the start, which relies on each resolved token being
                    // removed from the text by the replacement.
                    InStrPos = vString.IndexOf("[", StringComparison.InvariantCultureIgnoreCase);
                    bool breakKlammer = false;

                    if (InStrPos <= -1)
                    {
                        break;
                    }

                    // Uses the first "]" after the "["; without one the search ends.
                    lInStrPosRechts = vString.IndexOf("]", InStrPos, StringComparison.InvariantCultureIgnoreCase) - InStrPos - 1;
                    if (lInStrPosRechts < 0)
                        break;
                    platzhalter = vString.Substring(InStrPos + 1, lInStrPosRechts);

                    // An empty "[]" ends the scan and leaves it and every later placeholder
                    // unresolved.
                    if (lInStrPosRechts == 0)
                    {
                        break;
                    }

                    // When no key matches, the default pair's value is empty, which leads to the
                    // unsupported branch.
                    var keyValuePair = keywords.FirstOrDefault(p => string.Equals(p.Key, platzhalter, StringComparison.InvariantCultureIgnoreCase));
                    var bezeichnung = keyValuePair.Value;
                    sReplaceString = "";
                    bool showWarning = false;
                    if (!string.IsNullOrWhiteSpace(bezeichnung))
                    {
                        switch (bezeichnung)
                        {
                            case "abaKontoArtikel_ID":
								sReplaceString = kontoArtikel.Id.ToString();
								break;
                            case "abaKontoArtikel_Modus":
								sReplaceString = kontoArtikel.ModusItem.Bezeichnung;
								break;
                            case "Beleg_A0Empfaenger":
                                sReplaceString = pos.Parent.A0Konto;
                                break;
                            case "Beleg_A0Name1":
                                sReplaceString = pos.Parent.A0Name1;
                                break;
                            case "Beleg_A0Name2":
                                sReplaceString = pos.Parent.A0Name2;
                                break;
                            case "Beleg_A1Land":
                                sReplaceString = pos.Parent.A1Land;
                                // Falls back to the A0 country when the A1 country is blank.
                                if (string.IsNullOrWhiteSpace(sReplaceString))
                                    sReplaceString = pos.Parent.A0Land;
                                break;
                            case "BelegPosition_Artikelnummer":
                                sReplaceString = pos.Artikelnummer;
                                break;
                            case "BelegPosition_Artikelgruppe":
                                sReplaceString = pos.Artikelgruppe;
                                break;
                            case "BelegPosition_Bezeichnung1":
                                sReplaceString = pos.Bezeichnung1;
                                break;
                            case "BelegPosition_Bezeichnung2":
                                sReplaceString = pos.Bezeichnung2;
                                break;
                            default:
                                TraceLog.Logger.Warning("Der Platzhalter '" + platzhalter + "' wird nicht unterstützt.");

                                //Variable setzen um Meldung nur 1x anzuzeigen 
                                showWarning = true;
                                break;
                        }

                    }
                    else
                    {
                        sReplaceString = string.Empty;
                        TraceLog.Logger.Warning("Der Platzhalter '" + platzhalter + "' wird nicht unterstützt.");
                        showWarning = true;
                    }

                    //Variable setzen um Meldung nur 1x anzuzeigen 
                    if (showWarning)
                    {
                        break;
                    }

                    // Replaces the bracketed token with the mapped value, which may be empty or
                    // null when the source field is unset.
                    vString = vString.CustomReplace(sReplaceString, "[" + platzhalter + "]");
                    continue;
                }
                return vString;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
		
        #endregion
    }
}
