/*
 * Collects Dapper DynamicParameters for pallets, their load carriers, their positions, and the
 * batches and serial numbers of those positions in five separate lists. FromPalette recalculates
 * one pallet and turns the pallet, its flattened positions and their children into entries of
 * these lists. FromPaletten builds one container per pallet and merges them into one through
 * AddContainer.
 */
using System.Collections.Generic;
using System.Linq;

using Dapper;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Container für Paletten mit DynamicParameters
    /// </summary>
    public class PalettenParametersContainer
    {
        /// <summary>
        /// Fügt die Parameter aus einem anderen Container hinzu
        /// </summary>
        /// <param name="prmContainer"></param>
        public void AddContainer(PalettenParametersContainer prmContainer)
        {
            // AddRange appends the other container's parameter objects in order and leaves that
            // container unchanged, so each list ends up holding the entries of all merged pallets
            // one after another.
            Paletten.AddRange(prmContainer.Paletten);
            PalettenLadungstraeger.AddRange(prmContainer.PalettenLadungstraeger);
            PalPositionen.AddRange(prmContainer.PalPositionen);
            PalPositionenChargen.AddRange(prmContainer.PalPositionenChargen);
            PalPositionenSerien.AddRange(prmContainer.PalPositionenSerien);
        }
        public List<DynamicParameters> Paletten { get; set; } = new List<DynamicParameters>();
        public List<DynamicParameters> PalettenLadungstraeger { get; set; } = new List<DynamicParameters>();
        public List<DynamicParameters> PalPositionen { get; set; } = new List<DynamicParameters>();
        public List<DynamicParameters> PalPositionenChargen { get; set; } = new List<DynamicParameters>();
        public List<DynamicParameters> PalPositionenSerien { get; set; } = new List<DynamicParameters>();
        /// <summary>
        /// Erstellt die DynamicParameters aus einer PaletteItem
        /// </summary>
        /// <param name="palette"></param>
        /// <param name="additionalParameters"></param>
        /// <returns></returns>
        public static PalettenParametersContainer FromPalette(PaletteItem palette, Dictionary<string, object> additionalParameters)
        {
            PalettenParametersContainer cc = new PalettenParametersContainer();

            //Neue Werte berechnen
            palette.Calculate(true);
            palette.UpdateKeys();

            // Calculate and UpdateKeys above change the passed palette itself; they run before any
            // GetDynamicParameters call so every parameter set is taken from the recalculated
            // state.
            cc.Paletten.Add(palette.GetDynamicParameters(additionalParameters));

            // The same additionalParameters dictionary is handed to every pallet, position,
            // carrier, batch and serial number.
            cc.PalPositionen.AddRange(palette.Positionen.ToFlatList().Select(p => p.GetDynamicParameters(additionalParameters)));
            cc.PalettenLadungstraeger.AddRange(palette.LadungstraegerCol.Select(lt => lt.GetDynamicParameters(additionalParameters)));

            // Batches and serial numbers are collected for every position in the flat list, in
            // position order.
            foreach (var pos in palette.Positionen.ToFlatList())
            {
                cc.PalPositionenChargen.AddRange(pos.Chargen.Select(c => c.GetDynamicParameters(additionalParameters)));
                cc.PalPositionenSerien.AddRange(pos.Seriennummern.Select(s => s.GetDynamicParameters(additionalParameters)));
            }
            return cc;
        }

        /// <summary>
        /// Erstellt die DynamicParameters aus einer PaletteItemCollection
        /// </summary>
        /// <param name="paletten"></param>
        /// <param name="additionalParameters"></param>
        /// <returns></returns>
        public static PalettenParametersContainer FromPaletten(PaletteItemCollection paletten, Dictionary<string, object> additionalParameters)
        {
            PalettenParametersContainer c = new PalettenParametersContainer();
            // Two pallets with 3 and 2 positions give a container with 2 entries in Paletten and 5
            // in PalPositionen.
            foreach (var item in paletten)
            {
                c.AddContainer(FromPalette(item, additionalParameters));
            }
            return c;
        }
    }
}
