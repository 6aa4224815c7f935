/*
 * Prebuild step that, for Mde documents built by a pallet-capable engine, replaces each
 * pallet-article position's references with references split into Versandeinheiten. The command
 * parameter CreatePaletteMode decides how each reference's quantity is split, and
 * BestandswirkungVE decides the stock effect passed on. For every reference, a MengePositionItem
 * on a chosen storage place is split into per-unit quantities. CreateReferenzenWithPalette then
 * turns these into new references through the builder's PalettenManager. References already
 * holding a Versandeinheit are kept, and each position's reference list is swapped only after all
 * of its references are handled.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Sage100.Wawi.Mde.RENROZO;
using belnetor.Sage100.Wawi.Mde;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using UserDefinedField = belnetor.Shared.Data.UserDefinedField;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    internal class PalettenCreator : IPreBuilder
    {
        /// <summary>
        /// Bucht VE auf Palettenlagerplatz (Artikellager) bei Beleg aus Mobile
        /// </summary>
        public void Process(MdeBuildBase mdeBuilder)
        {
            // Only builders implementing IMdeBuildEnginePaletten supply a PalettenManager; all
            // others leave the document untouched.
            if (!(mdeBuilder is IMdeBuildEnginePaletten))
            {
                return;
            }

            // Both settings are read from the document type's command, converted to short and cast
            // to their enums.
            var bestandswirkung = (PalLagerwirkung)ConversionHelper.ToInt16(mdeBuilder.MdeBelegart.Command.GetParameter("BestandswirkungVE"));
            var createPaletteMode = (CreatePaletteMode)ConversionHelper.ToInt16(mdeBuilder.MdeBelegart.Command.GetParameter("CreatePaletteMode"));

            // Mode Keine disables the step before any position is read.
            if (createPaletteMode == CreatePaletteMode.Keine)
            {
                return;
            }

            var builder = (IMdeBuildEnginePaletten)mdeBuilder;
            var manager = builder.PalettenManager;
            // Ladungstraeger caused by the Mde Beleg itself, used as source for positions without
            // a main Ladungstraeger; it may be null.
            var mainVerursacherLadungstraeger = mdeBuilder.VorbereiteterBeleg.Ladungstraeger.Find(l => l.Verursacher == (short)LadungstraegerVerursacher.MdeBeleg);

            // Only positions of type Artikel or with raw PosType 3001 are processed; all others
            // keep their references unchanged.
            foreach (var pos in mdeBuilder.VorbereiteterBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001))
            {

                // Articles whose USER_IstPalettenArtikel is not true are logged and skipped, and
                // their references stay as they are.
                if (!pos.ArtikelItem.UserDefinedFields["USER_IstPalettenArtikel"].Value.ToBoolean())
                {
                    TraceLog.LogWarning("Artikel {Artikelnummer} (Ausprägung {AuspraegungID}) ist kein VE-Artikel.", pos.Artikelnummer, pos.AuspraegungID);
                    continue;
                }


                // Handling für VE VON Lp ohne LS
                // VE WERDEN ANDERS ANGEBUCHT (auf (Lager-)LP, der auf der aktuellen Position war)

                string vonLs = pos.Ladungstraegers.Find(b => b.Typ == LadungstraegerTyp.Ladungstraeger && b.IstHauptLadungstraeger)?.Ladungstraeger;
                // The first entry with the main Ladungstraeger's name has its Anzahl lowered by
                // one for each processed position.
                if (!string.IsNullOrWhiteSpace(vonLs))
                {
                    var hauptLpMatch = pos.Ladungstraegers.Find(b => b.Ladungstraeger == vonLs);
                    hauptLpMatch.Anzahl -= 1;
                }
                else
                {
                    // für den Fall dass die Position keinen Hauptladungsträger hat wird der von der Buchung verwendet
                    vonLs = mainVerursacherLadungstraeger?.Ladungstraeger;
                }




                // Works from the article master data: it supplies MengeBasisProPalette and
                // converts user-entered quantities to base quantity.
                var palCalculator = new PalMengenCalculator(pos.ArtikelItem);
                // Collects kept and newly created references in the order of the original ones.
                var newMdeBelegPosReferenzen = new System.Collections.Generic.List<MdeBelegPositionReferenz>();

                foreach (var refr in pos.Referenzen)
                {
                    // References with a pallet already carrying a Versandeinheit above 0 are taken
                    // over unchanged and not split again.
                    if (refr.Paletten.Exists(p => p.Versandeinheit > 0))
                    {
                        newMdeBelegPosReferenzen.Add(refr);
                        continue;
                    }

                    // With Bestandswirkung 0 the origin place HerkunftsLPKennung is used,
                    // otherwise the parent's LagerPlatzID. A null or 0 origin falls back to
                    // LagerPlatzID on the next line.
                    int lagerPlatzID = mdeBuilder.MdeBelegart.Bestandswirkung == 0 ? refr.Parent.HerkunftsLPKennung ?? 0 : refr.Parent.LagerPlatzID; // Hack != 0 == Palettenlagerplatz
                    if (lagerPlatzID == 0) lagerPlatzID = refr.Parent.LagerPlatzID;
                    var mengePosItem = refr.ToMengePositionItem(lagerPlatzID);
                    var newMenges = new MengePositionItemCollection();

                    switch (createPaletteMode)
                    {
                        // A positive USER_AnzahlPaletten divides the quantity into that many
                        // parts, using the position's decimal places. Otherwise the split uses the
                        // reference's own MengeBasis, taken as 0 when null.
                        case CreatePaletteMode.MengeFromMdePosRef:
                            if (pos.UserDefinedFields.Contains("USER_AnzahlPaletten") && ((UserDefinedField)pos.UserDefinedFields["USER_AnzahlPaletten"]).Value.ToInt16() > 0)
                            {
                                var numOfPallets = ((UserDefinedField)pos.UserDefinedFields["USER_AnzahlPaletten"]).Value.ToInt16();
                                newMenges.AddRange(mengePosItem.SplitByDivider(numOfPallets, (int)pos.MengeBasisNKS));
                            }
                            else
                            {
                                newMenges.AddRange(mengePosItem.Split(refr.MengeBasis ?? 0));
                            }
                            break;

                        case CreatePaletteMode.MengeFromStamm:
                            // Per-unit quantity comes from master data. A positive
                            // USER_MengeProPalette overrides it, converted with the position's
                            // MengeArt (0 if null).
                            var vemenge = palCalculator.MengeBasisProPalette;
                            if (pos.UserDefinedFields.Contains("USER_MengeProPalette") && ((UserDefinedField)pos.UserDefinedFields["USER_MengeProPalette"]).Value.ToDecimal() > 0)
                                vemenge = palCalculator.GetMengeBasis(((UserDefinedField)pos.UserDefinedFields["USER_MengeProPalette"]).Value.ToDecimal(), pos.MengeArt ?? 0);

                            // A zero per-unit quantity stops processing with error 25020 instead
                            // of splitting by 0.
                            if (vemenge == 0)
                                throw new OfficeLineException(25020, $"Pos. {pos.PosIndex}: Die Menge pro VE aus dem Benutzerfeld ergibt bei der Umrechnung auf die Basismenge den Wert 0");

                            newMenges.AddRange(mengePosItem.Split(vemenge));
                            break;
                        // Splits by 1 and, when master data gives a per-unit quantity, sets each
                        // part's MengeBasis and every Charge amount to that quantity.
                        case CreatePaletteMode.MengeIstAnzPaletten:
                            // mit 1 splitten -> ist eine neue Ausprägung => neue Ref
                            newMenges.AddRange(mengePosItem.Split(1));
                            // Without a master-data per-unit quantity, the parts keep their split
                            // quantity and are not checked against serial numbers.
                            if (palCalculator.MengeBasisProPalette == 0)
                            {
                                // da kann man nichts machen
                                break;
                            }

                            foreach (var newMenge in newMenges)
                            {
                                // dafür die Menge der Ref anpassen auf die Stammdatenmenge
                                newMenge.MengeBasis = palCalculator.MengeBasisProPalette;
                                foreach (var charge in newMenge.Chargen)
                                {
                                    charge.Menge = palCalculator.MengeBasisProPalette;
                                }
                                // hier tritt der Fall auf, dass die SNR die Menge pro Palette unterschreitet. Man kann diese also nicht je aufteilen (wegen PSeq=0 und = Fehlermeldung).
                                if (newMenge.Seriennummern.Any() && palCalculator.MengeBasisProPalette != (decimal)newMenge.Seriennummern.Count())
                                {
                                    // A part with serial numbers needs exactly as many of them as
                                    // the per-unit quantity. For example, 40 per unit with 38
                                    // serial numbers throws.
                                    throw new OfficeLineException($"Pos. {refr.Parent.PosIndex}: Versandeinheiten können nicht erstellt werden. Anz. Seriennummern" +
                                    " pro VE stimmt nicht mit Menge je VE aus Stammdaten überein.");
                                }
                            }
                            break;
                        // Same source as MengeFromStamm, but a zero per-unit quantity falls back
                        // to the reference's MengeBasis instead of throwing.
                        case CreatePaletteMode.MengeFromStammIf0ThenMdePosRef:
                            decimal stammMenge = palCalculator.MengeBasisProPalette;
                            if (pos.UserDefinedFields.Contains("USER_MengeProPalette") && ((UserDefinedField)pos.UserDefinedFields["USER_MengeProPalette"]).Value.ToDecimal() > 0)
                                stammMenge = palCalculator.GetMengeBasis(((UserDefinedField)pos.UserDefinedFields["USER_MengeProPalette"]).Value.ToDecimal(), pos.MengeArt ?? 0);
                            if (stammMenge == 0)
                                newMenges.AddRange(mengePosItem.Split(refr.MengeBasis ?? 0));
                            else
                                newMenges.AddRange(mengePosItem.Split(stammMenge));
                            break;
                    }

                    // Wenn in der MOnE auch der Ausgang gebucht wird, soll auch die VE (-->Wert aus dem Benutzerdialog haben !Kommissionierfahren mit SN!, sonst für Einlagerung und Ausbuchung egal) die Gegenbuchung haben.
                    short pct = bestandswirkung == PalLagerwirkung.AusEinlagernGegenbuchen ? mdeBuilder.MdeBelegart.Bestandswirkung : (short)bestandswirkung;
                    // Weight passed on is the sum of all the position's Ladungstraeger weights,
                    // with null counting as 0.
                    decimal pga = pos.Ladungstraegers.Sum(b => b.Gewicht ?? 0);
                    // pct is the document type's Bestandswirkung when the mode is
                    // AusEinlagernGegenbuchen, otherwise the mode's own numeric value. The split
                    // parts, source Ladungstraeger, weight and pct produce the references that
                    // replace this one.
                    newMdeBelegPosReferenzen.AddRange(refr.CreateReferenzenWithPalette(mdeBuilder, manager, newMenges, vonLs, pga, pct));
                }

                // Runs only after the loop above, because clearing pos.Referenzen earlier would
                // change the collection while it is being enumerated.
                pos.Referenzen.Clear();
                pos.Referenzen.AddRange(newMdeBelegPosReferenzen);
                
            }
            
        }
    }
}
