// Stand-in for the Renlarex host: the GARRITIX context the document print run hands to the print lists
// (Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck): the document, the position being printed and the
// keys of the print run (connection, info-print handle and date, index of the current table item, preparing an info print).
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace Renlarex.OfficeLine.Wawi.PrintEngine
{
    public class GarritixContextBelegdruck : GarritixContextEngine
    {
        public GarritixContextBelegdruck(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg, BelegPosition position) : base(mandant, listId)
        {
            Beleg = beleg;
            Position = position;
        }

        public Beleg Beleg { get; }
        public BelegPosition Position { get; }
        public int ConnectionID { get; set; }
        public int InfodruckHandle { get; set; }
        public DateTime InfodruckDatum { get; set; }
        public int CurrentTableItemIndex { get; set; }
        public bool IstPrepareInfoDruck { get; set; }
        /// <summary>Date before which older info-print rows are deleted (the foot-text lists of a direct invoice).</summary>
        public DateTime InfodruckDatumDelete { get; set; }
        /// <summary>The sub data sources the report uses (the handlers add theirs).</summary>
        public System.Collections.Generic.List<string> UsedSubDataSources { get; set; } = new System.Collections.Generic.List<string>();
        /// <summary>The document is printed in a translation (another language than the company's).</summary>
        public bool IstUebersetzung { get; set; }
    }
}
