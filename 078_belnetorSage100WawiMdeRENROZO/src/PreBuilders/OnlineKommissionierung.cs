/*
 * Splits the prepared MDE document into packing-compartment blocks and books each block's goods
 * onto its target shipping unit (Versandeinheit) through the PalettenManager. Process walks the
 * positions backwards, so a block's end marker is met first. InitZielPalette resolves the target
 * pallet there and sets its dimensions, storage location, production order and load carriers. The
 * block's normal positions then get picking positions on that pallet in
 * PrepareOlineKommissionierungSub. User-field values collected along the way are written to the
 * pallets only at the end, by AddZielPalettenSpecialFields.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.Tools.Constants;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Sprachversion;
using Lagerwirkung = belnetor.Shared.Lagerwirkung;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    public class OnlineKommissionierung : Mde.PreBuilders.IPreBuilder
    {
        /// <summary>
        /// Maps a pallet's CollectionKey to user-field name to the values collected for it, in
        /// collection order; duplicates are kept and only the first value is applied later. Neither
        /// dictionary is cleared in Process, so entries stay for the life of the instance.
        /// </summary>
        readonly Dictionary<string, Dictionary<string, List<string>>> ZielPalettenSecialFields = new Dictionary<string, Dictionary<string, List<string>>>();
        /// <summary>
        /// Pallets created for a BatchId, keyed by the lower-cased id, so every position with the
        /// same batch id, in any letter case, lands on one new pallet.
        /// </summary>
        readonly Dictionary<string, PaletteItem> BatchPaletteContainer = new Dictionary<string, PaletteItem>();
        /// <summary>
        /// Taken from the BestandswirkungVE parameter of the document type's command; anything
        /// other than NoAction or KeineAktion marks a filled target pallet as no longer in stock.
        /// </summary>
        private PalLagerwirkung PalLagerwirkung;

        /// <summary>
        /// Needs an IMdeBuildEnginePaletten builder and does nothing without a PalettenManager.
        /// Positions are changed and removed in place on VorbereiteterBeleg.
        /// </summary>
        public void Process(MdeBuildBase mdeBuilder)
        {
            var builder = mdeBuilder as IMdeBuildEnginePaletten;
            if (builder == null)
                throw new ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented,
                    "IMdeBuildEnginePaletten"));

            var mdeBeleg = mdeBuilder.VorbereiteterBeleg;
            var palMgr = builder.PalettenManager;
            if (palMgr == null)
                return;

            PalLagerwirkung = (PalLagerwirkung)ConversionHelper.ToInt16(Expression.GetParameter(mdeBuilder.MdeBelegart.Command, "BestandswirkungVE"));

            PaletteItem zielPal = null;

            // Iterating backwards lets RemoveAt(i) drop the current item without shifting the
            // positions still to be visited. Because of this order the end marker (1002) opens
            // zielPal and the start marker (1001) closes it, so positions in between see the
            // block's pallet.
            for (var i = mdeBeleg.Positionen.Count - 1; i >= 0; --i)
            {
                var pos = mdeBeleg.Positionen[i];
                if ((int)pos.PosType == 1002)
                {
                    // Packfach-Ende - Versandeinheiten-Detail muss entfernt werden
                    zielPal = InitZielPalette(builder, palMgr, pos);
                    mdeBeleg.Positionen.RemoveAt(i);
                }

                if ((int)pos.PosType == 1001)
                {
                    // Packfach-Anfang - nichts muss gemacht werden
                    zielPal = null;
                    mdeBeleg.Positionen.RemoveAt(i);
                }

                // Positions of type 1000 are removed only inside an open block; outside one they
                // stay.
                if ((int)pos.PosType == 1000 && zielPal != null)
                {
                    mdeBeleg.Positionen.RemoveAt(i);
                }

                if (pos.PosType == MdePositionsType.Normal || (int)pos.PosType == 3001)
                {
                    // When zielPal is null the null-conditional comparison is false, so the
                    // location is set only for a real pallet with no location yet.
                    if (zielPal?.LagerplatzID.GetValueOrDefault() == 0)
                        SetLagerplatz(builder, palMgr, zielPal, pos);

                    PrepareOlineKommissionierungSub(builder, pos, zielPal, mdeBuilder.Lagerwirkung);
                }
            }

            // Packfach-Versandeinheiten: In der Collection wurden Attribute/UserData-Werte gespeichert
            // Diese müssen nun am Collection-Modul auf die Versandeinheit-Instanzen übertragen werden
            AddZielPalettenSpecialFields(palMgr);
        }

        /// <summary>
        /// Does nothing for positions outside a block (zielPal null). Bills of materials that issue
        /// all components recurse into each sub-position with the same pallet, and the parent
        /// itself gets no picking position.
        /// </summary>
        private void PrepareOlineKommissionierungSub(IMdeBuildEnginePaletten mdeBuilder, MdeBelegPosition pos, PaletteItem zielPal, Lagerwirkung lagerWirkung)
        {
            if (zielPal == null)
                return;

            pos.SetParameter("OnlineKommissionierung", true);
            var palMgr = mdeBuilder.PalettenManager;

            if (pos.PosType != MdePositionsType.Normal && (int)pos.PosType != 3001)
                return;

            if (pos.StuecklistenTyp == MdeStuecklistenTypen.AbgangAlleKomponenten)
            {
                foreach (var subPos in pos.SubPositionen)
                {
                    PrepareOlineKommissionierungSub(mdeBuilder, subPos, zielPal, lagerWirkung);
                }
                return;
            }

            // References with zero or negative base quantity get no picking position. Each
            // remaining reference also adds its type and number to the pallet's user-field values.
            foreach (var posRef in pos.Referenzen.Where(r => r.MengeBasis > 0))
            {
                palMgr.SetDestinationKommPalette(zielPal, null);

                InitZielPaletteSpecialFields(zielPal, "USER_BelegnummerTyp", posRef.ReferenzTyp);
                InitZielPaletteSpecialFields(zielPal, "USER_Belegnummer", posRef.Referenznummer);

                // Only one pallet per reference is allowed. A reference without one gets a
                // placeholder pallet, so Paletten[0] below always exists.
                if (posRef.Paletten.Count > 1)
                    throw new NotSupportedException(string.Format("MdePos {0}: {1}", pos.PosIndex, Resources.ErrorMultiPalInPosRefSupported));

                if (!posRef.Paletten.Any())
                    posRef.AddPalette(0, 0, 0);

                var destPalPos = posRef.Paletten.Count == 1 ? posRef.Paletten[0].PalettePosition() : null;

                PalettePosItem zielPalPos = null;
                // The source location depends on the document type's stock effect: with effect 0
                // the origin location HerkunftsLPKennung is used, otherwise LagerPlatzID; null
                // becomes 0.
                var hklpkID = (mdeBuilder.MdeBelegart.Bestandswirkung == 0 ? pos.HerkunftsLPKennung : pos.LagerPlatzID) ?? 0;
                
                zielPalPos = palMgr.AddKommPosition(pos.ArtikelItem, pos.AuspraegungID, posRef.ToMengePositionItem(hklpkID), destPalPos, lagerWirkung);
                // Stores a clone of the new picking position on the reference pallet, then copies
                // its Versandeinheit, Belegjahr and StID onto the reference pallet and onto every
                // colli, so all of them point at the same booked entry.
                posRef.Paletten[0].SetPalettePosition(zielPalPos.Clone(true), palMgr);
                posRef.Paletten[0].Versandeinheit = zielPalPos.Versandeinheit;
                posRef.Paletten[0].Belegjahr = zielPalPos.Belegjahr;
                posRef.Paletten[0].StID = zielPalPos.StID;

                posRef.Collis.ForEach(b =>
                {
                    b.Versandeinheit = zielPalPos.Versandeinheit;
                    b.Belegjahr = zielPalPos.Belegjahr;
                    b.StID = zielPalPos.StID;
                });

                if (PalLagerwirkung != PalLagerwirkung.NoAction && PalLagerwirkung != PalLagerwirkung.KeineAktion)
                    palMgr.GetPaletteStamm(zielPal.Versandeinheit, zielPal.Belegjahr).IstInBestand = false;
            }

            // Aligns locations once any reference was booked. A target pallet that already has a
            // location overrides both location fields of the position. Otherwise the pallet's
            // master record takes the position's LagerPlatzID, or HerkunftsLPKennung when that is
            // not positive.
            if (pos.Referenzen.Exists(r => r.MengeBasis > 0))
            {
                if (zielPal.LagerplatzID.GetValueOrDefault() > 0)
                {
                    pos.LagerPlatzID = zielPal.LagerplatzID.GetValueOrDefault();
                    pos.HerkunftsLPKennung = zielPal.LagerplatzID.GetValueOrDefault();
                }
                else
                {
                    palMgr.GetPaletteStamm(zielPal.Versandeinheit, zielPal.Belegjahr).LagerplatzID = pos.LagerPlatzID > 0 ? pos.LagerPlatzID : pos.HerkunftsLPKennung;
                }
            }

            AddLadungstraegerToMdeBeleg(mdeBuilder, pos);
        }

        /// <summary>
        /// Uses the end-marker position's first reference and first pallet, creating either if
        /// missing, so the marker itself carries the pallet's measurements and identity.
        /// </summary>
        private PaletteItem InitZielPalette(IMdeBuildEnginePaletten mdeBuilder, PalettenManager palMgr, MdeBelegPosition pos)
        {
            //Erste Referenz der Position holen um die Massangaben zu aktualisieren
            var posRef = pos.Referenzen.Count == 0 ? pos.AddReferenz() : pos.Referenzen[0];
            var posPal = posRef.Paletten.Count == 0 ? posRef.AddPalette(0, 0, 0) : posRef.Paletten[0];
            var zielPal = GetPalette(palMgr, posPal);

            SetMassangaben(mdeBuilder.PalettenManager.GetPaletteStamm(zielPal.Versandeinheit, zielPal.Belegjahr), posPal, pos);
            SetLagerplatz(mdeBuilder, palMgr, zielPal, pos);

            // A production order (FaBelID) on the MDE document is stored on the pallet and used to
            // initialise its load carriers inside the current connection and transaction.
            if (pos.Parent.FaBelID.GetValueOrDefault() > 0)
            {
                zielPal.ProdAuftragNr = pos.Parent.FaBelID.GetValueOrDefault();
                PaletteDataFunctions.InitLadungstraegerCyreren(mdeBuilder.Mandant.MainDevice.RealConnection(), mdeBuilder.Mandant.MainDevice.RealTransaction(), mdeBuilder.Mandant.Id, zielPal.ProdAuftragNr.GetValueOrDefault(), zielPal);
            }

            if (pos.Ladungstraegers.Any())
            {
                // The main load carrier (Typ 0, IstHauptLadungstraeger) becomes the pallet's own
                // carrier. The count of the first entry for the same carrier is reduced by one, so
                // that carrier is not booked again as a loose one. For example, Anzahl 1 becomes 0
                // and that entry is skipped in AddLadungstraegerToMdeBeleg, while Anzahl 3 books
                // 2.
                var lt = pos.Ladungstraegers.Find(b => b.Typ == 0 && b.IstHauptLadungstraeger);
                if (lt != null)
                {
                    mdeBuilder.PalettenManager.SetLadungstraeger(zielPal, lt.Ladungstraeger);
                    pos.Ladungstraegers.Find(b => b.Ladungstraeger == lt.Ladungstraeger).Anzahl -= 1;
                }

                AddLadungstraegerToMdeBeleg(mdeBuilder, pos);
            }

            InitZielPaletteSpecialFields(zielPal, "USER_LetzterKommissionierer", pos.Parent.MdeErfasser);

            PalettenHelper.SetPalStammDetails(pos, palMgr, mdeBuilder.PalettenManager.GetPaletteStamm(zielPal.Versandeinheit, zielPal.Belegjahr));

            return zielPal;
        }

        /// <summary>
        /// Copies every load carrier of the position with a positive count, including its user
        /// fields, to the MDE document's carrier list. Verursacher is 2 when the document type's
        /// stock effect is negative, otherwise 1.
        /// </summary>
        private void AddLadungstraegerToMdeBeleg(IMdeBuildEnginePaletten mdeBuilder, MdeBelegPosition pos)
        {
            if (!pos.Ladungstraegers.Any()) return;

            foreach (var lt in pos.Ladungstraegers.Where(b => b.Anzahl > 0))
            {
                var mdeBelegLt = new MdeBelegLadungstraeger
                {
                    Mandant = lt.Mandant,
                    MdeBelID = lt.MdeBelID,
                    MachineID = lt.MachineID,
                    SessionID = lt.SessionID,
                    Ladungstraeger = lt.Ladungstraeger,
                    Anzahl = lt.Anzahl,
                    Gewicht = lt.Gewicht,
                    IstHauptLadungstraeger = lt.IstHauptLadungstraeger,
                    Verursacher = mdeBuilder.MdeBelegart.Bestandswirkung < 0 ? (short)2 : (short)1
                };

                ((UserDefinedFieldEntityBase)lt).UserDefinedFields.CopyTo(((UserDefinedFieldEntityBase)mdeBelegLt).UserDefinedFields);

                pos.Parent.Ladungstraeger.Add(mdeBelegLt);
            }
        }

        /// <summary>
        /// Resolves the pallet in this order: one already attached to the reference pallet, then a
        /// lookup by Versandeinheit and Belegjahr (error 25020 if missing), then the cached pallet
        /// for the BatchId, and finally a new picking pallet. The result is attached to posPal, so
        /// a second call returns it directly.
        /// </summary>
        private PaletteItem GetPalette(PalettenManager palMgr, MdeBelegPositionReferenzPal posPal)
        {
            var pal = posPal.Palette();
            if (pal != null) return pal;

            if (posPal.Versandeinheit > 0)
            {
                pal = palMgr.GetPalette(posPal.Versandeinheit, posPal.Belegjahr);
                if (pal == null) throw new OfficeLineException(25020, $"Versandeinheit {posPal.Versandeinheit}:{posPal.Belegjahr} nicht gefunden.");
            }
            else
            {
                if (!string.IsNullOrWhiteSpace(posPal.BatchId))
                {
                    if (BatchPaletteContainer.ContainsKey(posPal.BatchId.ToLower()))
                        pal = BatchPaletteContainer[posPal.BatchId.ToLower()];
                    else
                    {
                        pal = palMgr.SetDestinationKommPalette(null, null).ResultPalette;
                        BatchPaletteContainer.Add(posPal.BatchId.ToLower(), pal);
                    }
                }
                else 
                    pal = palMgr.SetDestinationKommPalette(null, null).ResultPalette;
            }
            posPal.SetPalette(pal, palMgr);
            return pal;
        }

        /// <summary>
        /// The target location is the position's LagerPlatzID when positive, else the document
        /// type's default. Nothing happens when it is 0 or already the pallet's location. A pallet
        /// that already sits somewhere first gets a rebooking prepared. For example, pallet at 5
        /// and position at 7 means a rebooking to 7, while pallet at 0 and default 3 just sets 3.
        /// </summary>
        private static void SetLagerplatz(IMdeBuildEnginePaletten mdeBuilder, PalettenManager palMgr, PaletteItem palette, MdeBelegPosition pos)
        {
            if (palette == null)
                return;

            var lpId = mdeBuilder.MdeBelegart.DefaultZiellagerplatzID ?? 0;
            if (pos.LagerPlatzID > 0)
                lpId = pos.LagerPlatzID;

            // Lagerplatz in Versandeinheit und im Stamm setzen
            if (lpId == 0 || lpId == palette.LagerplatzID)
                return;

            if (palette.LagerplatzID.GetValueOrDefault() != 0)
                palMgr.PrepareUmbuchungPalette(palMgr.GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr), lpId);

            palette.LagerplatzID = lpId;
        }

        private static void SetMassangaben(PaletteItem palette, MdeBelegPositionReferenzPal posPal, MdeBelegPosition pos)
        {
            if (palette == null || posPal == null)
                return;

            palette.SetNettoGewicht(posPal.Nettogewicht);

            // An explicit tare weight wins. Otherwise the tare is the carriers' weight times
            // count, e.g. two carriers of 25 give 50. If that sum is 0, the tare is left
            // unchanged.
            if (posPal.Taragewicht > 0)
                palette.SetTaraGewicht(posPal.Taragewicht);
            else
            {
                var ladungstraegerTaragewicht = pos.Ladungstraegers.Sum(b => b.Gewicht.GetValueOrDefault() * b.Anzahl);
                if (ladungstraegerTaragewicht > 0)
                    palette.SetTaraGewicht(ladungstraegerTaragewicht);
            }

            palette.SetBruttoGewicht(posPal.Bruttogewicht);
            palette.SetLaenge(posPal.Laenge);
            palette.SetBreite(posPal.Breite);
            palette.SetHoehe(posPal.Hoehe);
            palette.SetAnzahlKartonProLage(posPal.AnzahlLagen);
            palette.SetAnzahlIEKartonProLage(posPal.AnzahlIEKartonProLage);
        }

        /// <summary>
        /// Records a value only when the pallet defines a user field with that key. Values are
        /// applied later by AddZielPalettenSpecialFields, not here.
        /// </summary>
        private void InitZielPaletteSpecialFields(PaletteItem palette, string key, string value)
        {
            // UserData der Zielpalette intialisieren, falls sie in der Pos vorhanden sind
            if (!((UserDefinedFieldEntityBase)palette).UserDefinedFields.Contains(key))
                return;

            if (!ZielPalettenSecialFields.ContainsKey(palette.CollectionKey))
                ZielPalettenSecialFields.Add(palette.CollectionKey, new Dictionary<string, List<string>>());

            if (!ZielPalettenSecialFields[palette.CollectionKey].ContainsKey(key))
                ZielPalettenSecialFields[palette.CollectionKey].Add(key, new List<string>());

            ZielPalettenSecialFields[palette.CollectionKey][key].Add(value);
        }

        /// <summary>
        /// Because positions are processed backwards, the first collected value, which is the one
        /// applied, comes from the last matching position in document order. The value goes to both
        /// the collection pallet and its master record, and only for keys the collection pallet
        /// defines.
        /// </summary>
        private void AddZielPalettenSpecialFields(PalettenManager palMgr)
        {
            if (palMgr == null)
                return;

            foreach (var palCollection in ZielPalettenSecialFields.Keys)
            {
                var palKey = PaletteItem.GetPaletteKey(palCollection);
                var collPal = palMgr.GetPalette(palKey.Versandeinheit, palKey.Belegjahr);
                var stammPal = palMgr.GetPaletteStamm(palKey.Versandeinheit, palKey.Belegjahr);

                // Collection keys whose pallet is no longer in the PalettenManager are skipped.
                if (collPal == null)
                    continue;

                foreach (var key in ZielPalettenSecialFields[palCollection].Keys.Where(b => ((UserDefinedFieldEntityBase)collPal).UserDefinedFields.Contains(b)))
                {
                    if (!ZielPalettenSecialFields[palCollection][key].Any())
                        continue;

                    ((UserDefinedFieldEntityBase)collPal).UserDefinedFields[key].Value = ZielPalettenSecialFields[palCollection][key].FirstOrDefault();
                    ((UserDefinedFieldEntityBase)stammPal).UserDefinedFields[key].Value = ZielPalettenSecialFields[palCollection][key].FirstOrDefault();
                }
            }
        }
    }
}
