/*
 * Serves the list entries for an analysis attribute's selection list. The optional Separator and
 * the MerkmalID are read from the incoming parameters, and the attribute is loaded for the current
 * Mandant. Depending on the attribute's ComboBoxMode, the group strings built by ErfassungsHelper
 * are returned as parameters. Any exception cancels the call, sets a German error message and
 * yields an empty parameter set.
 */
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data;
using static belnetor.RENROZO.Chargen.ChargenAnalysenEnum;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using Renlarex.OfficeLine.Shared.RealTimeData.DataReferenceProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataReferences
{
    public class AnalysenMerkmalDataReferenceProvider : DataReferenceProcessBase
    {
        /// <summary>
        /// Fixed identifier this provider reports to its base class.
        /// </summary>
        protected override string Name
        {
            get { return "AnalysenMerkmalDataReference"; }
        }

        /// <summary>
        /// The result stays empty when parameters is null, when MerkmalID is 0 or negative, when
        /// the attribute is not found, when its mode is null, when the mode is
        /// AnalysenComboboxModeOff, or when the mode is not one of the listed cases.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Declared outside the try block, so the read value survives into the catch scope.
            var merkmalBezeichnung = "";
            try
            {
                var result = new NamedParameters();
                if (parameters != null)
                {
                    var separator = "";
                    // Separator is optional and is looked up first, so a call without it still
                    // works and passes the empty string on to the helper.
                    if(parameters.Any(p => p.Name == "Separator"))
                    {
                        separator = parameters.GetItemEx("Separator").Value;
                    }

                    // MerkmalID is required; if reading or converting it throws, the catch below
                    // turns the exception into a cancel.
                    var merkmalID = parameters.GetItemEx("MerkmalID").GetInt32();
                    merkmalBezeichnung = parameters.GetItemEx("MerkmalBezeichnung").Value;
                    if(merkmalID > 0)
                    {
                        var merkmal = AnalysenMerkmaleData.Get(Mandant, merkmalID);
                        if(merkmal != null && merkmal.ComboBoxMode != null)
                        {
                            // Custom, Gruppenkennzeichen_Lieferant and Gruppenkennzeichen_Kunde
                            // all build their entries with the same helper call, using the
                            // attribute and the separator.
                            switch (merkmal.ComboBoxMode.Value)
                            {
                                case AnalysenComboboxModes.AnalysenComboboxModeOff:
                                    break;
                                case AnalysenComboboxModes.Custom:
                                    var gruppenListe = ErfassungsHelper.GetAnalysenMerkmaleDataReference(Mandant, merkmal, separator);
                                    foreach (var gruppe in gruppenListe)
                                    {
                                        // Each group becomes its own String parameter, all named
                                        // "Gruppe". For example, helper output ["A","B"] yields
                                        // two parameters, Gruppe=A and Gruppe=B, in list order.
                                        var np = new NamedParameter { Name = "Gruppe", Value = gruppe, DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String };
                                        result.Add(np);
                                    }
                                    break;
                                case AnalysenComboboxModes.Gruppenkennzeichen_Lieferant:
                                case AnalysenComboboxModes.Gruppenkennzeichen_Kunde:
                                    gruppenListe = ErfassungsHelper.GetAnalysenMerkmaleDataReference(Mandant, merkmal, separator);
                                    foreach (var gruppe in gruppenListe)
                                    {
                                        var np = new NamedParameter { Name = "Gruppe", Value = gruppe, DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String };
                                        result.Add(np);
                                    }
                                    break;
                            }
                        }
                    }
                }
                return result;
            }
            catch (Exception ex)
            {
                // The caller is told to cancel, and the exception text is appended to the fixed
                // message; an empty set is returned instead of partial results.
                cancel = true;
                cancelMessage = $"Fehler bei Auswahl der Listeneinträge zum Analysenmerkmal! " + ex.Message;
                return new NamedParameters();
           }
        }

        protected override void Prepare()
        {
            
        }
    }
}
