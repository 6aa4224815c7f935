/*
 * Regroups a prepared MDE document by sales order when its target pallet is divided into packing
 * compartments, which are child pallets. Process reads the target pallet from the last position's
 * first reference and stops unless that pallet's master has children. Otherwise the document is
 * rebuilt from a deep copy: for each referenced order a start-marker position, then one copy of
 * each position holding only that order's reference, then an end-marker position. GetPackfach and
 * GetPachfachPalette map each order to its compartment through the order's USER_Packfach column.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.Tools.Constants;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    public class PackfachVerteiler : Mde.PreBuilders.IPreBuilder
    {
        /// <summary>
        /// Reads USER_Packfach of the sales document with this BelId and caches it per id,
        /// including an empty or null result, so each order is queried only once per instance.
        /// </summary>
        private string GetPackfach(int referenzId)
        {
            if (packFachs.ContainsKey(referenzId))
                return packFachs[referenzId];

            var sql = "select USER_Packfach from KHKVKBelege with (readuncommitted) where Mandant = @mandant and BelId = @belId";
            var packFach = _man.MainDevice.ExecuteScalar<string>(sql, new { mandant = _man.Id, belId = referenzId });
            packFachs.Add(referenzId, packFach);
            return packFachs[referenzId];
        }

        /// <summary>
        /// Returns the first child pallet whose Packfach matches, or null for an empty value or no
        /// match.
        /// </summary>
        private PaletteItem GetPachfachPalette(string packFach)
        {
            return string.IsNullOrEmpty(packFach) ? null : _zielPaletteStamm.ChildPaletten.FirstOrDefault(p => p.Packfach == packFach);
        }

        private readonly Dictionary<int, string> packFachs = new Dictionary<int, string>();

        private PaletteItem _zielPaletteStamm = null;
        private Mandant _man = null;

        public void Process(MdeBuildBase mdeBuilder)
        {
            _man = mdeBuilder.Mandant;
            var builder = mdeBuilder as IMdeBuildEnginePaletten;
            if (builder == null)
                throw new ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));

            var palMgr = builder.PalettenManager;

            if (!mdeBuilder.VorbereiteterBeleg.Positionen.Any())
                return;

            // Zielpalette entnehmen aus (letzter) Pos
            var pos = mdeBuilder.VorbereiteterBeleg.PositionenFlattern().Last();
            var posPal = pos.Referenzen[0].Paletten.FirstOrDefault();
            if (posPal == null)
                return;

            _zielPaletteStamm = palMgr.GetPaletteStamm(posPal.Versandeinheit, posPal.Belegjahr);
            // ist Zielpalette ein Vereleacht oder Kommissionierung
            if (_zielPaletteStamm == null || !_zielPaletteStamm.ChildPaletten.Any())
                return;

            // Da mdeBuilder.VorbereiteterBeleg evtl. direkt Refernzen der PosPalette auslesen muss und diese im Ablauf schon
            // einmal benötigt werden, wird hier eine Kopie des Belegs erstellt
            // diedamit im ORGF auf den clonedBeleg iteriert wird (kopie), muss jeder ReferenzID Gruppiert werden ansonsten muss die ORGF erweitert werden
            // Mit dreser Lösung könnte es vorkommen, das ein Beleg in mehreren Versandeinheiten/Paletten verbucht wird - das ist aber kein spezifischer Packfach-Verteiler Use Case
            var clonedBeleg = mdeBuilder.VorbereiteterBeleg.Clone(true);
            // New marker ids continue after the highest existing position id. For example, with a
            // maximum of 10 and two orders the markers get 11, 12, 13 and 14.
            var maxMdeBelPosId = mdeBuilder.VorbereiteterBeleg.PositionenFlattern().Max(p => p.MdeBelPosID);
            mdeBuilder.VorbereiteterBeleg.Positionen.Clear();
            // References without a positive ReferenzBelID are in no group and are therefore
            // dropped from the rebuilt document. A position that references two orders ends up
            // once in each order's block.
            foreach (var posRefGrp in clonedBeleg.PositionenFlattern().SelectMany(p => p.Referenzen).Where(r => r.ReferenzBelID.GetValueOrDefault() > 0).GroupBy(r => r.ReferenzBelID.GetValueOrDefault()))
            {
                var packFach = GetPachfachPalette(GetPackfach(posRefGrp.Key));
                // The formatted customer document number is used in the error text and as the
                // markers' Referenznummer.
                var referenznummer = BelegFunctions.FormatBelegNummer(_man, Erfassungsart.Kunde, posRefGrp.Key);
                if (packFach == null)
                    throw new ArgumentOutOfRangeException("Für Beleg " + referenznummer + " kann keine Packfach-Versandeinheit gefunden werden");

                ++maxMdeBelPosId;
                AddNewMdeBelegPosition(mdeBuilder, MdePositionsType.PackfachAnfang, posRefGrp.Key, maxMdeBelPosId, packFach, referenznummer);

                foreach (var posRef in posRefGrp)
                {
                    if (posRef.ReferenzTyp != "VK")
                        throw new ArgumentException("Config Error Packfach-Verteiler ist nur für Veraufsbelege vorgesehen");

                    // Each copy keeps only the current reference, so every block holds exactly the
                    // references of one order.
                    var posCopy = posRef.Parent.Clone(mdeBuilder.VorbereiteterBeleg);
                    posCopy.Referenzen.Clear();
                    var posRefCopy = posRef.Clone(posCopy);
                    posCopy.Referenzen.Add(posRefCopy);
                    mdeBuilder.VorbereiteterBeleg.Positionen.Add(posCopy);
                }

                ++maxMdeBelPosId;
                AddNewMdeBelegPosition(mdeBuilder, MdePositionsType.PackfachEnde, posRefGrp.Key, maxMdeBelPosId, packFach, referenznummer);
            }
        }

        /// <summary>
        /// A marker position loads the user fields for its class from the database and gets one
        /// reference of type VK to the compartment pallet (Versandeinheit, Belegjahr).
        /// Referenznummer is set only when it is not blank.
        /// </summary>
        private void AddNewMdeBelegPosition(MdeBuildBase mdeBuilder, MdePositionsType posType, int referenzBelId, int mdeBelPosId, PaletteItem palette, string referenznummer = "")
        {
            var pos = mdeBuilder.VorbereiteterBeleg.AddPosition();
            pos.UserDefinedFields = Shared.Data.UserDefinedFieldsProvider.GetUserDefinedFields(mdeBuilder.Mandant.MainDevice.RealConnection(), mdeBuilder.Mandant.MainDevice.RealTransaction(), pos.UserDefinedFieldsClassName);
            pos.MdeBelPosID = mdeBelPosId;
            pos.PosType = posType;

            var posRef = pos.AddReferenz();
            posRef.AddPalette(palette.Versandeinheit, palette.Belegjahr, 0);
            posRef.MdeBelPosID = pos.MdeBelPosID;
            posRef.ReferenzBelID = referenzBelId;
            posRef.ReferenzTyp = "VK";
            if (!string.IsNullOrWhiteSpace(referenznummer))
                posRef.Referenznummer = referenznummer;
        }
    }
}
