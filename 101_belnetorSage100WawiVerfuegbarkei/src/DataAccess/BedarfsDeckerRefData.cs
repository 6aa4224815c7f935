/*
 * Finds the supply that covers a demand position and returns it as a BedarfsDeckerRefItem. The
 * supply can be a purchase order, a production order, a purchase dispo stack entry or a production
 * dispo stack entry. The public four-argument overload tries these kinds in a fixed order and
 * returns the first hit. The mode-specific overload builds the item for one kind. The internal
 * overloads take a sales document position or a production order position, supply its handle, date
 * and causer type, and can store the result on the position for later reads.
 */
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using Enums = belnetor.Sage100.Wawi.Verfuegbarkeit.Enums;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    public class BedarfsDeckerRefData
    {
        /// <summary>
        /// For a sales document position, uses its handle, its loaded delivery date and causer type
        /// value 0 for the lookup.
        /// </summary>
        internal static BedarfsDeckerRefItem GetBedarfsDeckerRefItem(Mandant man, BelegPosition pos, bool saveResult = false)
        {
            BedarfsDeckerRefItem result = null;
            // A position whose handle is 0 or negative skips the lookup, so the result stays null.
            // With saveResult that null is still stored on the position.
            if (pos.Handle > 0)
                result = BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, pos.Handle, pos.LieferterminLoaded(man), (DispositionBedarfsverursacher)0);
            if (saveResult)
                pos.SetBedarfsDeckerRefItem(result, true);
            return result;
        }

        /// <summary>
        /// For a production order position, uses its position handle and loaded demand date, with
        /// causer type value 70 instead of 0, so it matches different link rows than the sales
        /// overload.
        /// </summary>
        internal static BedarfsDeckerRefItem GetBedarfsDeckerRefItem(Mandant man, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition pos, bool saveResult = false)
        {
            BedarfsDeckerRefItem result = null;
            if (pos.BelegPositionsHandle > 0)
                result = BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, pos.BelegPositionsHandle, pos.BedarfsterminLoaded(man), (DispositionBedarfsverursacher)70);
            if (saveResult)
                pos.SetBedarfsDeckerRefItem(result, true);
            return result;
        }

        /// <summary>
        /// Reads the item already attached to the position first. Only when none is attached does
        /// it query the database, and it stores that result on the position so the next call can
        /// skip the query.
        /// </summary>
        internal static bool HatBedarfsdecker(Mandant man, BelegPosition belPos)
        {
            var result = belPos.GetBedarfsDeckerRefItem(true) ?? BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, belPos, true);
            return result != null;
        }
        /// <summary>
        /// Builds the item for a single supply kind. Only the reference fields for that kind are
        /// filled and the others are 0 or null. The item's date is always the passed demand date,
        /// not a date of the supply. It returns null when no link row exists or when the linked
        /// dispo position is not found.
        /// </summary>
        public static BedarfsDeckerRefItem GetBedarfsDeckerRefItem(Mandant man, int belPosId, DateTime bedarftermin, DispositionBedarfsverursacher verursacher, Enums.BedarfsdeckerModus bedarfsdeckerModus)
        {
            if (belPosId == 0)
                return null;
            switch (bedarfsdeckerModus)
            {
                case Enums.BedarfsdeckerModus.Bestellung:
                    // Only the first matching purchase link row is used. Any further rows for the
                    // same position and causer are ignored.
                    EKBelegePositionenBedarfVerursacherItem ekBcbVerursacher = EntityData.GetEkBelegePositionenBedarfVerursacher(man, belPosId, verursacher).FirstOrDefault();

                    if (ekBcbVerursacher != null)
                    {
                        var retVal = new BedarfsDeckerRefItem
                        {
                            BelPosId = belPosId,
                            DispoStapelPosId = 0,
                            DispoStapelTyp = (DispositionStapeltyp)0,
                            DispoStapelkennung = null,
                            BelPosIdEinkauf = ekBcbVerursacher.BelPosID,
                            FaBelId = 0,
                            MengeBasis = ekBcbVerursacher.MengeBasisValue,
                            Liefertermin = bedarftermin
                        };
                        retVal.SetMode(man, Enums.BedarfsdeckerModus.Bestellung);
                        return retVal;
                    }
                    break;
                case Enums.BedarfsdeckerModus.DispoStapelEinkauf:
                    DispostapelPositionenVerursacherItem dispoPosEfToVerursacher = EntityData.GetDispostapelBedarfVerursacher(man, belPosId, verursacher).FirstOrDefault();
                    if (dispoPosEfToVerursacher != null)
                    {
                        // The link row alone is not enough: the stack position must also exist,
                        // otherwise the code breaks out of the switch and returns null.
                        DispostapelPositionenItem ef = man.MainDevice.Entities.DispostapelPositionen.GetItem(dispoPosEfToVerursacher.DispoPosID, man.Id);
                        if (ef != null)
                        {
                            var retVal = new BedarfsDeckerRefItem
                            {
                                BelPosId = belPosId,
                                DispoStapelPosId = dispoPosEfToVerursacher.DispoPosID,
                                DispoStapelTyp = (DispositionStapeltyp)(man.MainDevice.Entities.Dispostapel.GetItem(ef.StapelkennungValue, (short)2, man.Id)?.Stapeltyp ?? 2),
                                DispoStapelkennung = ef.StapelkennungValue,
                                BelPosIdEinkauf = 0,
                                FaBelId = 0,
                                MengeBasis = dispoPosEfToVerursacher.MengeBasis.GetValueOrDefault(),
                                Liefertermin = bedarftermin
                            };
                            retVal.SetMode(man, Enums.BedarfsdeckerModus.DispoStapelEinkauf);
                            return retVal;
                        }
                    }
                    break;
                case Enums.BedarfsdeckerModus.DispoStapelProduktion:
                    // Queries the same link table as the purchase stack case. What makes it the
                    // production case is that the ID is looked up in the PPS stack position table,
                    // and the stack type is always 0.
                    DispostapelPositionenVerursacherItem dispoPosFaToVerursacher = EntityData.GetDispostapelBedarfVerursacher(man, belPosId, verursacher).FirstOrDefault();
                    if (dispoPosFaToVerursacher != null)
                    {
                        PpsDispostapelPositionenItem fa = man.MainDevice.Entities.PpsDispostapelPositionen.GetItem(dispoPosFaToVerursacher.DispoPosID, man.Id);
                        if (fa != null)
                        {
                            PpsDispostapelItem ppsDispo = man.MainDevice.Entities.PpsDispostapel.GetItem(fa.Stapelkennung, man.Id);
                            var retVal = new BedarfsDeckerRefItem
                            {
                                BelPosId = belPosId,
                                DispoStapelPosId = dispoPosFaToVerursacher.DispoPosID,
                                DispoStapelTyp = (DispositionStapeltyp)0,
                                DispoStapelkennung = fa.Stapelkennung,
                                BelPosIdEinkauf = 0,
                                FaBelId = 0,
                                MengeBasis = dispoPosFaToVerursacher.MengeBasis.GetValueOrDefault(),
                                Liefertermin = bedarftermin
                            };
                            retVal.SetMode(man, Enums.BedarfsdeckerModus.DispoStapelProduktion);
                            return retVal;
                        }
                    }
                    break;
                case Enums.BedarfsdeckerModus.Fertigungsauftrag:
                    PpsFaBelegeBedarfVerursacherItem ppsFaBelegeBedarfVerursacherItem = PpsData.GetPpsVerursacher(man, belPosId, verursacher).FirstOrDefault();
                    if (ppsFaBelegeBedarfVerursacherItem != null)
                    {
                        var retVal = new BedarfsDeckerRefItem
                        {
                            BelPosId = belPosId,
                            DispoStapelPosId = 0,
                            DispoStapelTyp = (DispositionStapeltyp)0,
                            DispoStapelkennung = null,
                            BelPosIdEinkauf = 0,
                            FaBelId = ppsFaBelegeBedarfVerursacherItem.BelID,
                            MengeBasis = ppsFaBelegeBedarfVerursacherItem.MengeBasisValue,
                            Liefertermin = bedarftermin
                        };
                        retVal.SetMode(man, Enums.BedarfsdeckerModus.Fertigungsauftrag);
                        return retVal;
                    }
                    break;
                default:
                    // An unknown mode throws instead of returning null, so callers can tell "no
                    // coverer" apart from an unsupported mode.
                    throw new NotSupportedException($"Bedarfsdecker-Modus '{bedarfsdeckerModus}' nicht unterstüzt.");
            }
            return null;
        }
        /// <summary>
        /// Tries the kinds in priority order: purchase order, production order, purchase stack,
        /// production stack. For example, a position with both a purchase link and a stack link
        /// gets the purchase item, and the stack is never queried.
        /// </summary>
        public static BedarfsDeckerRefItem GetBedarfsDeckerRefItem(Mandant man, int belPosId, DateTime bedarftermin, DispositionBedarfsverursacher verursacher)
        {
            if (belPosId == 0)
                return null;
            var bestellung = GetBedarfsDeckerRefItem(man, belPosId, bedarftermin, verursacher, Enums.BedarfsdeckerModus.Bestellung);
            if (bestellung is object)
                return bestellung;
            var fa = GetBedarfsDeckerRefItem(man, belPosId, bedarftermin, verursacher, Enums.BedarfsdeckerModus.Fertigungsauftrag);
            if (fa is object)
                return fa;
            var dispoStapelEinkauf = GetBedarfsDeckerRefItem(man, belPosId, bedarftermin, verursacher, Enums.BedarfsdeckerModus.DispoStapelEinkauf);
            if (dispoStapelEinkauf is object)
                return dispoStapelEinkauf;
            var dispoStapelProduktion = GetBedarfsDeckerRefItem(man, belPosId, bedarftermin, verursacher, Enums.BedarfsdeckerModus.DispoStapelProduktion);
            if (dispoStapelProduktion is object)
                return dispoStapelProduktion;
            return null;
        }
    }
}
