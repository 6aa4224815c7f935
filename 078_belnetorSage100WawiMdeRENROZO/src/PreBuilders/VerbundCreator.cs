/*
 * Links the pallets of a prepared MDE document to a target pallet. Process decides from the
 * document type whether a target position must exist or be added, then walks the positions from
 * last to first. Each target position gets its pallet from InitZielPalette, and the normal or
 * master-pallet positions visited after it (earlier in the list) are joined to that pallet by
 * PreparePalettenVerbund. A master-amount position is removed and ends the current link.
 */
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Erstellt ggf. eine Verbund-Palette
    /// Bei Palette in Palette wird ggf. die Zielpalette angelegt
    /// </summary>
    public class VerbundCreator : IPreBuilder
    {

        /// <summary>
        /// Gross-Pos mit notwendigen Sub-Pos konstruieren aufgrund der Einstellung
        /// für MDE-Belegart:
        /// - Kein Masterbetrag
        /// - Zielpalette anlegen
        /// </summary>
        public void Process(MdeBuildBase mdeBuilder)
        {
            // Pallet handling needs both the base builder and the pallet interface, so a builder
            // without the interface is rejected.
            IMdeBuildEnginePaletten palBuilder = mdeBuilder as IMdeBuildEnginePaletten;

            if (palBuilder == null)
            {
                throw new System.ArgumentException(string.Format(belnetor.Sage100.Wawi.Mde.RENROZO.Properties.Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));
            }

            MdeBeleg beleg = mdeBuilder.VorbereiteterBeleg;
            PalettenManager palMgr = palBuilder.PalettenManager;

            if (palMgr == null) return;

            PaletteItem zielVater = null;

            // The comparison is lifted, so a null setting counts as master mode just like any
            // non-zero value; in that mode nothing is added, and a document without a
            // MasterPalZielLBPos is left untouched.
            int? onInMasterMode = mdeBuilder.MdeBelegart.OnlinekommissionierungMasterModus;
            if (onInMasterMode != 0)
            {
                if (!beleg.Positionen.Any() || !beleg.Positionen.Exists(p => p.PosType == MdePositionsType.MasterPalZielLBPos))
                {
                    return;
                }
            }
            else
            {
                // Example: with master mode 0, three normal positions, no target position and
                // PalInPalWirkung Standard, a ZielLBPos is added; an empty document or the
                // OnlinePicking setting adds none.
                if (beleg.Positionen.Any() && !beleg.Positionen.Exists(p => p.PosType == MdePositionsType.ZielLBPos || p.PosType == MdePositionsType.MasterPalZielLBPos)
                    && !(mdeBuilder.MdeBelegart.PalInPalWirkung == PalInPalWirkung.OnlinePicking))
                {
                    MdeBelegPosition newMasterZielPos = beleg.AddPosition();
                    newMasterZielPos.PosType = MdePositionsType.ZielLBPos;


                    // The new position gets one reference with one pallet entry, so
                    // InitZielPalette reuses Referenzen[0] and Paletten[0] instead of creating
                    // them.
                    MdeBelegPositionReferenz masterZielPosRef = newMasterZielPos.AddReferenz();
                    masterZielPosRef.AddPalette(0, 0, 0);
                }
            }

            // Walking backwards lets RemoveAt drop a position without shifting the indexes still
            // to be visited, and makes a target position apply to the positions before it in the
            // list.
            for (int iii = beleg.Positionen.Count - 1; iii >= 0; iii--)
            {
                MdeBelegPosition pos = beleg.Positionen[iii];

                if (pos.PosType == MdePositionsType.ZielLBPos
                    || pos.PosType == MdePositionsType.MasterPalZielLBPos)
                {
                    zielVater = InitZielPalette(palBuilder, palMgr, pos);
                    pos.PosType = MdePositionsType.Normal2Quittung;
                    pos.SetPalette(zielVater, palMgr);
                }
                else if (pos.PosType == MdePositionsType.MasterBetrag)
                {
                    // Positions before a master amount are only linked again if another target
                    // position lies between them and it.
                    zielVater = null;
                    beleg.Positionen.RemoveAt(iii);
                }
                else if (pos.PosType == MdePositionsType.Normal
                    || pos.PosType == MdePositionsType.MasterPal
                    || pos.PosType == MdePositionsType.Normal2Quittung)
                {
                    if (zielVater != null)
                    {
                        PreparePalettenVerbund(palBuilder, pos, zielVater);
                    }
                }

            }
        }


        /// <summary>
        /// Joins every pallet of the position's references to zielVater and, except for inventory
        /// document types, sets the reference parent's locations to the target pallet's storage
        /// location, or 0 when that is null.
        /// </summary>
        private static void PreparePalettenVerbund(IMdeBuildEnginePaletten mdeBuilder, MdeBelegPosition pos, PaletteItem zielVater)
        {
            if (zielVater == null)
            {
                throw new OfficeLineException(Properties.Resources.ErrorVerbundPaletteNotDefined);
            }

            PalettenManager palMgr = mdeBuilder.PalettenManager;

            // Positions whose StuecklistenTyp is Kopf are skipped and keep their pallets unlinked.
            if (pos.StuecklistenTyp != null && pos.StuecklistenTyp == MdeStuecklistenTypen.Kopf)
            {
                return;
            }

            // Alle Paletten verbinden...

            foreach (MdeBelegPositionReferenz posRef in pos.Referenzen)
            {
                if (posRef.Paletten.Count == 0)
                {
                    continue;
                }

                foreach (MdeBelegPositionReferenzPal posPal in posRef.Paletten)
                {
                    palMgr.AddPalette2Palette(zielVater, posPal.Palette());
                }

                if (!mdeBuilder.MdeBelegart.IstInventur)
                {
                    posRef.Parent.HerkunftsLPKennung = zielVater.LagerplatzID ?? 0;
                    posRef.Parent.LagerPlatzID = zielVater.LagerplatzID ?? 0;
                }
            }


        }


        /// <summary>
        /// Finds or creates the target pallet of a target position, using its first reference and
        /// first pallet entry and creating either if absent, then copies measurements, production
        /// order data and the pallet carrier onto it.
        /// </summary>
        private static PaletteItem InitZielPalette(IMdeBuildEnginePaletten mdeBuilder, PalettenManager palMgr, MdeBelegPosition pos)
        {
            MdeBuildBase mdeBuildBase = mdeBuilder as MdeBuildBase;

            MdeBelegPositionReferenz posRef = pos.Referenzen.Count == 0 ? pos.AddReferenz() : pos.Referenzen[0];
            MdeBelegPositionReferenzPal posPal = posRef.Paletten.Count == 0 ? posRef.AddPalette() : posRef.Paletten[0];
            PaletteItem zielPalette = posPal.Palette();

            if (zielPalette == null)
            {
                // An entry that names a Versandeinheit but has no loaded pallet gets that existing
                // pallet from the manager by Versandeinheit and Belegjahr.
                if (posPal.Versandeinheit > 0)
                {
                    zielPalette = palMgr.GetPalette(posPal.Versandeinheit, posPal.Belegjahr);
                    SetMassangaben(zielPalette, posPal);
                    posPal.SetPalette(zielPalette, palMgr);
                }
                else
                {
                    // With PalInPalWirkung Standard the target pallet must already be given, so a
                    // missing one aborts with an OfficeLineException naming the position index.
                    if (mdeBuildBase.MdeBelegart.PalInPalWirkung == PalInPalWirkung.Standard)
                    {
                        throw new OfficeLineException(string.Format("MdePos {0}: {1}", pos.PosIndex, Properties.Resources.ErrorVerbundPaletteNotDefined));
                    }
                    else
                    {
                        // An der Position muss die NEUE Zielpalette abgelegt werden...
                        zielPalette = palMgr.GetNewPalette(0, 0);
                        posPal.SetPalette(zielPalette, palMgr);
                        // The new pallet takes the document type's default target location, or 0
                        // if none; a position location greater than 0 overrides it.
                        zielPalette.LagerplatzID = mdeBuilder.MdeBelegart.DefaultZiellagerplatzID ?? 0;

                        if (pos.LagerPlatzID > 0)
                        {
                            zielPalette.LagerplatzID = pos.LagerPlatzID;
                        }
                    }

                    SetMassangaben(zielPalette, posPal);
                }
            }
            else
            {
                // When the pallet already exists, the measurements go to the master record from
                // GetPaletteStamm rather than to the pallet item.
                SetMassangaben(mdeBuilder.PalettenManager.GetPaletteStamm(zielPalette.Versandeinheit, zielPalette.Belegjahr), posPal);
            }

            // Only a parent production order ID greater than 0 is copied to the pallet, and the
            // carrier data is then initialised within the client's current connection and
            // transaction.
            if (pos.Parent.FaBelID > 0)
            {
                zielPalette.ProdAuftragNr = pos.Parent.FaBelID;
                belnetor.RENROZO.Paletten.PaletteDataFunctions.InitLadungstraegerCyreren(
                    mdeBuilder.Mandant.MainDevice.RealConnection(),
                    mdeBuilder.Mandant.MainDevice.RealTransaction(),
                    mdeBuilder.Mandant.Id,
                    zielPalette.ProdAuftragNr ?? 0,
                    zielPalette
                    );
            }

            // The pallet's carrier is set only when the position holds a carrier of the pallet
            // carrier type.
            if (pos.Ladungstraegers.Any(b => b.Typ == LadungstraegerTyp.Ladungstraeger))
                mdeBuilder.PalettenManager.SetLadungstraeger(zielPalette, pos.Ladungstraegers.Find(b => b.Typ == LadungstraegerTyp.Ladungstraeger).Ladungstraeger);

            return zielPalette;
        }

        /// <summary>
        /// Copies the weights, dimensions and per-layer carton values of the pallet entry onto the
        /// pallet.
        /// </summary>
        private static void SetMassangaben(PaletteItem palette, MdeBelegPositionReferenzPal posPal)
        {
            palette.SetBruttoGewicht(posPal.Bruttogewicht);
            palette.SetNettoGewicht(posPal.Nettogewicht);
            palette.SetTaraGewicht(posPal.Taragewicht);
            palette.SetLaenge(posPal.Laenge);
            palette.SetBreite(posPal.Breite);
            palette.SetHoehe(posPal.Hoehe);
            palette.SetAnzahlKartonProLage(posPal.AnzahlLagen);
            palette.SetAnzahlIEKartonProLage(posPal.AnzahlIEKartonProLage);
        }

    }

}
