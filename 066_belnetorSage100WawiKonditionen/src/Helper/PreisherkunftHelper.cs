/*
 * Builds a price-origin breakdown for a whole document or for one position as a flat, ordered list
 * of PreisherkunftItem rows, and writes manual edits from such a list back into the document. The
 * document overload fills its header from the Beleg and calls CreatePreisherkunftList, which calls
 * AddToPreisherkunftList with a per-position heading for every article position and then
 * AddToPreisherkunftBeleg once for the totals. The position overload calls AddToPreisherkunftList
 * directly, without a heading. Both overloads serialize the finished list into
 * PreisherkunftListLoadJson. ChangesToBeleg later takes an edited list, finds each row's position
 * and copies changed prices and discounts into the position or document, recalculating after each
 * change.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Data;
using belnetor.Sage100.Wawi.Konditionen.Preisherkunft;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pelriro.Buchungserfassung;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProvider;
using Renlarex.OfficeLine.Wawi.Tools;
using Newtonsoft.Json;
using Renlarex.OfficeLine.Data;
using ArtikelMengenart = Renlarex.OfficeLine.Data.Entities.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.Konditionen.Helper
{
    /// <summary>
    /// Stateless helper: every method here catches any exception, writes it to TraceLog and
    /// rethrows it with a bare throw, so callers still see the original exception and stack trace.
    /// </summary>
    public static class PreisherkunftHelper
    {
        /// <summary>
        /// Document-level capture: Position stays null and Menge 0 because the rows cover every
        /// article position, and MitPosInfo is true to match the per-position headings that
        /// CreatePreisherkunftList adds.
        /// </summary>
        public static PreisherkunftErfassung CreatePreisherkunftErfassung(Mandant man, Beleg beleg)
        {
            try
            {
                PreisherkunftErfassung result = new PreisherkunftErfassung
                {
                    Beleg = (beleg.Belegart.Bezeichnung + " " + beleg.BelegnummerFormatiert),
                    Betrag = beleg.Nettobetrag,
                    Wkz = beleg.Wkz,
                    Position = null,
                    Menge = 0m,
                    MengeNks = 0,
                    MitPosInfo=true
                };
                // The collection must be complete before the JSON snapshot two lines below is
                // taken, so this assignment has to come first.
                result.PreisherkunftCollection = CreatePreisherkunftList(man, beleg);
                result.HinweisText = Properties.Resources.PreisherkunftHinweisText;
                // The load snapshot records the list exactly as built; the save JSON starts null,
                // and nothing in this class sets it.
                result.PreisherkunftListLoadJson = JsonConvert.SerializeObject(result.PreisherkunftCollection);
                result.PreisherkunftListSaveJson = null;
                return result;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static PreisherkunftErfassung CreatePreisherkunftErfassung(Mandant man, BelegPosition pos)
        {
            try
            {
                // Decimal places follow the position's quantity kind: Handelsmenge uses
                // MengeHandelNks, Verpackung uses VKMengeVerpackungNks, and any other kind keeps
                // MengeBasisNks.
                short nks = pos.MengeBasisNks;
                if (pos.Mengenart == ArtikelMengenart.Handelsmenge)
                    nks = pos.MengeHandelNks;
                else if (pos.Mengenart == ArtikelMengenart.Verpackung)
                    nks = pos.VKMengeVerpackungNks;

                // Betrag and Wkz come from the parent document, so even this single-position
                // capture shows the document's net amount rather than the position's.
                PreisherkunftErfassung result = new PreisherkunftErfassung()
                {
                    Beleg = (pos.Parent.Belegart.Bezeichnung + " " + pos.Parent.BelegnummerFormatiert),
                    Betrag = pos.Parent.Nettobetrag,
                    Wkz = pos.Parent.Wkz,
                    Position = (pos.Positionsnummer + ": " + pos.Artikelnummer + " - " + pos.Bezeichnung1),
                    Menge = pos.Menge,
                    MengeNks = nks,
                    MitPosInfo=false
                };

                // Passing false means no spacer or "Pos." heading row is added; the rows go
                // straight into result.PreisherkunftCollection, so that collection must already
                // exist when the object is constructed.
                AddToPreisherkunftList(man, pos, false, result.PreisherkunftCollection);
                result.HinweisText = Properties.Resources.PreisherkunftHinweisText;
                result.PreisherkunftListLoadJson = JsonConvert.SerializeObject(result.PreisherkunftCollection);
                result.PreisherkunftListSaveJson = null;

                return result;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Only positions of type Artikel produce rows; a document with no article positions yields
        /// an empty list with no totals section.
        /// </summary>
        public static PreisherkunftList CreatePreisherkunftList(Mandant man, Beleg beleg)
        {
            try
            {
                PreisherkunftList collection = new PreisherkunftList();

                BelegPosition firstPos = null;
                foreach (BelegPosition pos in beleg.Positionen)
                {
                    if (pos.Positionstyp != Positionstyp.Artikel)
                        continue;

                    // The first article position is kept as the reference position for the totals
                    // section.
                    if (firstPos == null)
                        firstPos = pos;
                    AddToPreisherkunftList(man, pos, true, collection);
                }

                if (firstPos != null)
                {
                    // Totals are appended once, after all position blocks, using the first article
                    // position as their reference.
                    AddToPreisherkunftBeleg(man, firstPos, false, collection);
                }
                return collection;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Appends one position's block in a fixed order: optional position heading, calculated
        /// price, optional purchase details, hidden conditions, position discount, other
        /// conditions, document discounts, document graduated discounts, then purchase price, gross
        /// profit and result. Each section starts with a blank spacer row followed by a titled
        /// header row.
        /// </summary>
        public static void AddToPreisherkunftList(Mandant man, BelegPosition pos, bool mitPosInfo, PreisherkunftList itemCollection)
        {
            try
            {
                // Conditions are fetched once and read by both condition passes below; the result
                // may be null, which both passes check before looping.
                KonditionList collektionKonditionen = KonditionenManager.GetKonditionen(man, pos);

                PreisherkunftItem item;
                string text = null;

                //Position
                bool gruppe = false;
                if (mitPosInfo)
                {
                    // The leading blank spacer is added only when rows already exist, so the first
                    // position block in a list does not start with an empty row.
                    if (itemCollection.Count > 0)
                    {
                        item = new PreisherkunftItem();
                        itemCollection.Add(item);
                        item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, string.Empty);
                    }
                    text = "Pos. " + pos.Positionsnummer + ": " + pos.Artikelnummer + " - " + pos.Bezeichnung1;

                    item = new PreisherkunftItem();
                    itemCollection.Add(item);
                    gruppe = true;
                    item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, text);
                }

                //Berechneter Preis
                item = new PreisherkunftItem();
                itemCollection.Add(item);
                // Each item is added to the list before its Init call, and the list itself is also
                // passed into the call.
                item.InitPosPreis(man, pos, PreisherkunftPosTypes.Preis, itemCollection);

                //Bedarfsdecker.Einkauf.Details
                if (PreisherkunftData.GetBedarfsdeckerEinkaufDetails(man, pos) is object)
                {
                    item = new PreisherkunftItem();
                    itemCollection.Add(item);
                    item.InitPosBedarfdeckerEinkauf(man, pos, PreisherkunftPosTypes.BedarfsdeckerEinkauf, itemCollection);
                }

                //Kondition verdeckt
                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, string.Empty);
                text = "verdeckte Konditionen";

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, text);
                // First pass: only conditions of type Verdeckt produce rows here;
                // RechnungsUnwirksam and all other types are skipped.
                if (collektionKonditionen is object)
                {
                    for (int i = 0; i < collektionKonditionen.Count; i++)
                    {
                        var kondition = collektionKonditionen[i];
                        switch (kondition.KonditionTyp.GetValueOrDefault())
                        {
                            case Constants.KonditionTyp.RechnungsUnwirksam:
                                break;
                            case Constants.KonditionTyp.Verdeckt:
                                item = new PreisherkunftItem();
                                itemCollection.Add(item);
                                item.InitPosKondition(man, pos, PreisherkunftPosTypes.Rabatt, kondition, itemCollection);
                                break;
                            default:
                                break;
                        }
                    }
                }

                //Positionsrabatt
                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, string.Empty);
                text = "Positionsrabatt";

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, text);

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitPosRabatt(man, pos, PreisherkunftPosTypes.Rabatt, itemCollection);

                //Konditionen (nicht verdeckt)
                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, string.Empty);
                text = "Konditionen";

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                gruppe = true;
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, text);
                // Second pass: every condition except Verdeckt produces a row, including
                // RechnungsUnwirksam, so across both passes each condition is shown exactly once.
                // Example: conditions of types Verdeckt, Verdeckt and RechnungsUnwirksam give two
                // rows in the hidden section and one row in this section.
                if (collektionKonditionen is object)
                {
                    for (int i = 0; i < collektionKonditionen.Count; i++)
                    {
                        var kondition = collektionKonditionen[i];
                        switch (kondition.KonditionTyp.GetValueOrDefault())
                        {
                            case Constants.KonditionTyp.Verdeckt:
                                break;
                            default:
                                item = new PreisherkunftItem();
                                itemCollection.Add(item);
                                item.InitPosKondition(man, pos, PreisherkunftPosTypes.Rabatt, kondition, itemCollection);
                                break;
                        }
                    }
                }

                //Belegrabatt
                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, string.Empty);
                text = "Belegrabatte";

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, text);

                // A document discount slot is shown only when its text is not blank and its base
                // is non-zero; the slot number 1, 2 or 3 is passed on, and ChangesToBeleg maps
                // BelegRabattIndex 1 to 3 onto Rabatt1 to Rabatt3.
                if (!(string.IsNullOrWhiteSpace(pos.Parent.Rabatttext1)) && pos.Parent.Rabattbasis1 != 0)
                {
                    item = new PreisherkunftItem();
                    itemCollection.Add(item);
                    item.InitBelegRabatt(man, pos, PreisherkunftPosTypes.Rabatt, 1, itemCollection);
                }
                if (!(string.IsNullOrWhiteSpace(pos.Parent.Rabatttext2)) && pos.Parent.Rabattbasis2 != 0)
                {
                    item = new PreisherkunftItem();
                    itemCollection.Add(item);
                    item.InitBelegRabatt(man, pos, PreisherkunftPosTypes.Rabatt, 2, itemCollection);
                }
                if (!(string.IsNullOrWhiteSpace(pos.Parent.Rabatttext3)) && pos.Parent.Rabattbasis3 != 0)
                {
                    item = new PreisherkunftItem();
                    itemCollection.Add(item);
                    item.InitBelegRabatt(man, pos, PreisherkunftPosTypes.Rabatt, 3, itemCollection);
                }

                //Belegrabatt - Staffelrabatte
                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, string.Empty);
                text = "Beleg Staffelrabatte";

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, text);

                // When the document has no graduated discounts, or the collection is null, this
                // section consists of its header rows only.
                if (pos.Parent.Staffelrabatte is object && pos.Parent.Staffelrabatte.Any())
                {
                    foreach (var belegStaffellrabatt in pos.Parent.Staffelrabatte)
                    {
                        item = new PreisherkunftItem();
                        itemCollection.Add(item);
                        item.InitBelegStaffelrabatt(man, pos, PreisherkunftPosTypes.Rabatt, belegStaffellrabatt, itemCollection);
                    }
                }

                //end
                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, string.Empty);

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitPosEinkaufsPreis(man, pos, PreisherkunftPosTypes.Einkaufspreis, itemCollection);

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitPosRohertrag(man, pos, PreisherkunftPosTypes.Rohertrag, itemCollection);

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitPosErgebnis(man, pos, PreisherkunftPosTypes.Rohertrag, itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Appends the document totals: a spacer when the list is not empty, a "Summen" header
        /// that, unlike the other section headers, uses the Gruppenkopf position type, and two
        /// InitBelegErgebnis rows that differ only in the final flag passed (false, then true).
        /// </summary>
        private static void AddToPreisherkunftBeleg(Mandant man, BelegPosition pos, bool mitPosInfo, PreisherkunftList itemCollection)
        {
            try
            { 
                PreisherkunftItem item;
                string text = null;
                if (itemCollection.Count > 0)
                {
                    item = new PreisherkunftItem();
                    // Here the item is initialized before it is added, unlike the other rows,
                    // which are added first.
                    item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Text, string.Empty);
                    itemCollection.Add(item);
                }
                text = "Summen";

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                bool gruppe = true;
                item.InitGruppenKopf(PreisherkunftTemplateTypes.Text, PreisherkunftPosTypes.Gruppenkopf, text);

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitBelegErgebnis(man, pos, PreisherkunftPosTypes.Rohertrag, itemCollection, false);

                item = new PreisherkunftItem();
                itemCollection.Add(item);
                item.InitBelegErgebnis(man, pos, PreisherkunftPosTypes.Rohertrag, itemCollection, true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Übernahme der manuellen Änderungen in den Beleg
        /// </summary>
        public static void ChangesToBeleg(Mandant man, Beleg beleg, BelegPosition position, PreisherkunftList itemCollection)
        {
            // When a position is given, every row is applied to that position; otherwise each
            // row's position is found through its BelegPositionUuid.
            try
            {
                // Remembers the last resolved position so that consecutive rows of the same
                // position are matched by one UUID comparison instead of a new search through all
                // positions.
                BelegPosition belegPosZuletzt = null;

                for (int i = 0; i < itemCollection.Count - 1; i++)
                {

                    var item = itemCollection[i];
                    if (item == null)
                        continue;

                    BelegPosition belegPos = null;
                    if (position is object) belegPos = position;
                    if (belegPos == null && !string.IsNullOrWhiteSpace(item.BelegPositionUuid))
                    {
                        if (belegPosZuletzt is object && item.BelegPositionUuid == item.GetPositionUuid(belegPosZuletzt))
                            belegPos = belegPosZuletzt;
                        if (belegPos == null)
                        {
                            // The search covers Artikel, Freitext and TeilfakturaAnzahlung
                            // positions, comparing the UUID that item.GetPositionUuid derives for
                            // each candidate with the row's stored UUID.
                            belegPos = beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Freitext || p.Positionstyp == Positionstyp.TeilfakturaAnzahlung).ToList().Find(a => item.GetPositionUuid(a) == item.BelegPositionUuid);
                        }
                    }

                    // A row that carries a UUID but matches no position throws 25020 and stops
                    // processing; changes already written for earlier rows stay in the document.
                    if (belegPos == null && !string.IsNullOrWhiteSpace(item.BelegPositionUuid))
                    {
                        throw new OfficeLineException(25020,
                            "Belegposition konnte nicht ermittelt werden.");
                    }

                    if (belegPos is object)
                        belegPosZuletzt = belegPos;

                    switch (item.Preisherkunft)
                    {
                        case PreisherkunftTyp.None:
                            break;
                        case PreisherkunftTyp.PosPreis:
                            // The value is written and the position recalculated only when the
                            // edited amount differs from the current price, so rows left unchanged
                            // trigger no recalculation.
                            if (belegPos.Einzelpreis != item.BetragManuell)
                            {
                                belegPos.Einzelpreis = item.BetragManuell;
                                // The manual price is also copied into the USER_KondEinzelPreis
                                // user field, and the integer flag is set before Calculate runs.
                                belegPos.UserProperties["USER_KondEinzelPreis"].Value = belegPos.Einzelpreis;
                                belegPos.GARRITIXProperties.IntegerValues["belnetorRemoveVerdeckteKonditionen"] = -1;//Einzelpreis manuell - Konditionen löschen.
                                belegPos.Calculate();
                            }
                            break;
                        case PreisherkunftTyp.PosRabatt:
                            // The position discount percentage is replaced by the manual
                            // percentage only when it differs, followed by a recalculation of the
                            // position.
                            if (belegPos.Rabatt != item.ProzentsatzManuell)
                            {
                                belegPos.Rabatt = item.ProzentsatzManuell;
                                belegPos.Calculate();
                            }
                            break;
                        // Condition rows of every kind are displayed but never written back to the
                        // document.
                        case PreisherkunftTyp.PosKonditionRechnungswirksam:
                        case PreisherkunftTyp.PosKonditionVerdeckt:
                        case PreisherkunftTyp.PosKonditionRechnungsUnwirksam:
                            break;
                        case PreisherkunftTyp.BelegRabatt:
                            // BelegRabattIndex chooses which of the three document discount slots
                            // is compared; each slot that changes triggers its own document
                            // recalculation with Calculate(false).
                            if (item.BelegRabattIndex==1 && beleg.Rabatt1 != item.ProzentsatzManuell)
                            {
                                beleg.Rabatt1 = item.ProzentsatzManuell;
                                beleg.Calculate(false);
                            }
                            if (item.BelegRabattIndex == 2 && beleg.Rabatt2 != item.ProzentsatzManuell)
                            {
                                beleg.Rabatt2 = item.ProzentsatzManuell;
                                beleg.Calculate(false);
                            }
                            if (item.BelegRabattIndex == 3&& beleg.Rabatt3 != item.ProzentsatzManuell)
                            {
                                beleg.Rabatt3 = item.ProzentsatzManuell;
                                beleg.Calculate(false);
                            }
                            break;
                        case PreisherkunftTyp.BelegStaffelRabatt:
                            // An id of 0 means the row is not linked to a graduated discount, and
                            // an id with no matching Handle among the document's Staffelrabatte is
                            // skipped; neither case raises an error.
                            if (item.BelegStaffelrabattId == 0)
                                break;
                            var br = beleg.Staffelrabatte.FirstOrDefault(p => p.Handle == item.BelegStaffelrabattId);
                            if (br == null)
                                break;
                            // Only a changed percentage is written to the matched graduated
                            // discount, followed by a recalculation of the document with
                            // Calculate(false).
                            if (br.RabattProzent != item.ProzentsatzManuell)
                            {
                                br.RabattProzent = item.ProzentsatzManuell;
                                beleg.Calculate(false);
                            }
                            break;
                        default:
                            // Row types without a handler are not applied; a verbose log entry
                            // names the skipped row by its Bezeichnung.
                            TraceLog.LogVerbose("Preisherkunft für '" + item.Bezeichnung + "' übernehmen übersprungen: (ChangesToBeleg)");
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
