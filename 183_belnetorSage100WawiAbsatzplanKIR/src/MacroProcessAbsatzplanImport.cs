/*
 * Bridges the macro process's named parameters and a sales-plan import entity. The incoming values
 * are copied into an AbsatzplanImportItem and a manager is built around that item. The "_Method"
 * parameter then decides whether the manager is initialised for the form or prepared and executed.
 * Afterwards the same item is copied back into the parameters, so any change the manager made to
 * it reaches the caller. Manager errors become a cancel with their summary; an exception does the
 * same with its message and skips the copy back.
 */
using static belnetor.AbsatzplanKI.abaEnum;
using belnetor.AbsatzplanKI.Entities;
using belnetor.Sage100.Wawi.AbsatzplanKI.BusinessLogic;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.RealTimeData.MacroProcesses
{
    public class MacroProcessAbsatzplanImport : MacroProcessBase
    {
        protected override string Name => nameof(MacroProcessAbsatzplanImport);

        /// <summary>
        /// The copy back runs for every method name, including one that no case matches. It also
        /// runs when errors were recorded, so the caller sees the item's state even on cancel.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                var method = parameters.TryGetItem("_Method").Value;

                // parameter: AbsatzplanImport-Dataset entität
                AbsatzplanImportItem absatzplanItem = ParametersToObject(parameters);


                // The same item instance goes to the constructor and, for Execute, to Prepare.
                // Both therefore work on one object, and the later copy back reads from it.
                var absatzplanManager = new AbsatzplanManager(Mandant, absatzplanItem);

                switch (method)
                {

                    case "InitForm":
                        // InitForm only initialises; no Prepare or Execute runs, but the item is
                        // still copied back below.
                        absatzplanManager.Initialize();
                        break;

                    case "Execute":
                        // Execute follows Prepare directly, and errors are checked only once both
                        // have run.
                        absatzplanManager.Prepare(absatzplanItem);
                        absatzplanManager.Execute();
                        break;
                        

                }

                // Errors do not stop the copy back; they only set cancel and the summary message.
                if (absatzplanManager.Errors.Count > 0)
                {
                    cancel = true;
                    cancelMessage = absatzplanManager.Errors.GetDescriptionSummary();
                }

                parameters = ObjectToParameters(absatzplanItem, parameters);

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {

        }

        /// <summary>
        /// Writes each item field into its parameter only when the caller supplied that key; keys
        /// left unwritten keep the text they came in with. Enums go out as their Int16 value in
        /// text, and dates as "yyyy-MM-dd HH:mm", which drops seconds: a Planstart at 08:15:42 is
        /// written with 08:15 as its time.
        /// </summary>
        private NamedParameters ObjectToParameters(AbsatzplanImportItem absatzplanItem, NamedParameters parameters)
        {

            // ToInt16 on the enum gives its numeric value, matching the Int16-to-enum cast in
            // ParametersToObject.
            if (parameters.TryGetItem("pImportModus") != null) parameters.TryGetItem("pImportModus").Value = ConversionHelper.ToInt16(absatzplanItem.ImportModus).ToString();
            if (parameters.TryGetItem("pAbsatzplanImportKIMethode") != null) parameters.TryGetItem("pAbsatzplanImportKIMethode").Value = ConversionHelper.ToInt16(absatzplanItem.ImportKIMethode).ToString();
            if (parameters.TryGetItem("pAbsatzplanPlannummer") != null) parameters.TryGetItem("pAbsatzplanPlannummer").Value = absatzplanItem.Plannummer;
            if (parameters.TryGetItem("pAbsatzplanPlannummerAuswahl") != null) parameters.TryGetItem("pAbsatzplanPlannummerAuswahl").Value = absatzplanItem.PlannummerAuswahl;
            if (parameters.TryGetItem("pAbsatzplanBezeichnung1") != null) parameters.TryGetItem("pAbsatzplanBezeichnung1").Value = absatzplanItem.Bezeichnung1;
            if (parameters.TryGetItem("pAbsatzplanBezeichnung2") != null) parameters.TryGetItem("pAbsatzplanBezeichnung2").Value = absatzplanItem.Bezeichnung2;
            if (parameters.TryGetItem("pAbsatzplanMatchcode") != null) parameters.TryGetItem("pAbsatzplanMatchcode").Value = absatzplanItem.Matchcode;
            if (parameters.TryGetItem("pAbsatzplanPlanart") != null) parameters.TryGetItem("pAbsatzplanPlanart").Value = ConversionHelper.ToInt16(absatzplanItem.Planart).ToString();
            if (parameters.TryGetItem("pAbsatzplanIntervallArt") != null) parameters.TryGetItem("pAbsatzplanIntervallArt").Value = ConversionHelper.ToInt16(absatzplanItem.Intervallart).ToString();
            if (parameters.TryGetItem("pAbsatzplanIntervallStartArt") != null) parameters.TryGetItem("pAbsatzplanIntervallStartArt").Value = ConversionHelper.ToInt16(absatzplanItem.IntervallStartArt).ToString();
            if (parameters.TryGetItem("pAbsatzplanPlanstart") != null) parameters.TryGetItem("pAbsatzplanPlanstart").Value = ConversionHelper.ToDateTime(absatzplanItem.Planstart).ToString("yyyy-MM-dd HH:mm");
            if (parameters.TryGetItem("pAbsatzplanPlanende") != null) parameters.TryGetItem("pAbsatzplanPlanende").Value = ConversionHelper.ToDateTime(absatzplanItem.Planende).ToString("yyyy-MM-dd HH:mm");
            
            // Aktiv is written as "-1" for true and "0" for false, not as a .NET boolean string.
            if (parameters.TryGetItem("pAktiv") != null) parameters.TryGetItem("pAktiv").Value = ConversionHelper.ToBoolean(absatzplanItem.Aktiv)?"-1":"0";
            if (parameters.TryGetItem("pErstelltBenutzer") != null) parameters.TryGetItem("pErstelltBenutzer").Value = absatzplanItem.ErstelltBenutzer;
            // The audit fields are copied like the others; nothing here sets them to the current
            // user or time.
            if (parameters.TryGetItem("pErstelltDatum") != null) parameters.TryGetItem("pErstelltDatum").Value = ConversionHelper.ToDateTime(absatzplanItem.ErstelltDatum).ToString("yyyy-MM-dd HH:mm");
            if (parameters.TryGetItem("pGeaendertBenutzer") != null) parameters.TryGetItem("pGeaendertBenutzer").Value = absatzplanItem.GeaendertBenutzer;
            if (parameters.TryGetItem("pGeaendertDatum") != null) parameters.TryGetItem("pGeaendertDatum").Value = ConversionHelper.ToDateTime(absatzplanItem.GeaendertDatum).ToString("yyyy-MM-dd HH:mm");


            return parameters;
        }

        /// <summary>
        /// Builds a fresh item, so a key the caller left out keeps whatever the new item starts
        /// with, not any earlier value. Each read is guarded by the same null check as the
        /// write-back, which keeps the two methods symmetric key by key.
        /// </summary>
        private AbsatzplanImportItem ParametersToObject(NamedParameters parameters)
        {

            AbsatzplanImportItem absatzplanItem = new AbsatzplanImportItem();

            // The Int16 value is cast straight to the enum with no range check, so an unknown
            // number becomes an unnamed enum value rather than an error.
            if (parameters.TryGetItem("pImportModus") != null) absatzplanItem.ImportModus = (AbsatzplanImportModus)ConversionHelper.ToInt16(parameters.TryGetItem("pImportModus").Value);
            if (parameters.TryGetItem("pAbsatzplanImportKIMethode") != null) absatzplanItem.ImportKIMethode = (AbsatzplanImportKIMethode)ConversionHelper.ToInt16(parameters.TryGetItem("pAbsatzplanImportKIMethode").Value);
            if (parameters.TryGetItem("pAbsatzplanPlannummer") != null) absatzplanItem.Plannummer = parameters.TryGetItem("pAbsatzplanPlannummer").Value;
            if (parameters.TryGetItem("pAbsatzplanPlannummerAuswahl") != null) absatzplanItem.PlannummerAuswahl = parameters.TryGetItem("pAbsatzplanPlannummerAuswahl").Value;
            if (parameters.TryGetItem("pAbsatzplanBezeichnung1") != null) absatzplanItem.Bezeichnung1 = parameters.TryGetItem("pAbsatzplanBezeichnung1").Value;
            if (parameters.TryGetItem("pAbsatzplanBezeichnung2") != null) absatzplanItem.Bezeichnung2 = parameters.TryGetItem("pAbsatzplanBezeichnung2").Value;
            if (parameters.TryGetItem("pAbsatzplanMatchcode") != null) absatzplanItem.Matchcode = parameters.TryGetItem("pAbsatzplanMatchcode").Value;
            if (parameters.TryGetItem("pAbsatzplanPlanart") != null) absatzplanItem.Planart = (AbsatzplanPlanarten)ConversionHelper.ToInt16(parameters.TryGetItem("pAbsatzplanPlanart").Value);
            if (parameters.TryGetItem("pAbsatzplanIntervallArt") != null) absatzplanItem.Intervallart = (AbsatzplanIntervallArten)ConversionHelper.ToInt16(parameters.TryGetItem("pAbsatzplanIntervallArt").Value);
            if (parameters.TryGetItem("pAbsatzplanIntervallStartArt") != null) absatzplanItem.IntervallStartArt = (AbsatzplanIntervallStartArten)ConversionHelper.ToInt16(parameters.TryGetItem("pAbsatzplanIntervallStartArt").Value);
            // Dates are read back with ConversionHelper.ToDateTime from the text that
            // ObjectToParameters formats.
            if (parameters.TryGetItem("pAbsatzplanPlanstart") != null) absatzplanItem.Planstart = ConversionHelper.ToDateTime(parameters.TryGetItem("pAbsatzplanPlanstart").Value);
            if (parameters.TryGetItem("pAbsatzplanPlanende") != null) absatzplanItem.Planende = ConversionHelper.ToDateTime(parameters.TryGetItem("pAbsatzplanPlanende").Value);
            
            if (parameters.TryGetItem("pAktiv") != null) absatzplanItem.Aktiv = ConversionHelper.ToBoolean(parameters.TryGetItem("pAktiv").Value);
            if (parameters.TryGetItem("pErstelltBenutzer") != null) absatzplanItem.ErstelltBenutzer = parameters.TryGetItem("pErstelltBenutzer").Value;
            if (parameters.TryGetItem("pErstelltDatum") != null) absatzplanItem.ErstelltDatum = ConversionHelper.ToDateTime(parameters.TryGetItem("pErstelltDatum").Value);
            if (parameters.TryGetItem("pGeaendertBenutzer") != null) absatzplanItem.GeaendertBenutzer = parameters.TryGetItem("pGeaendertBenutzer").Value;
            if (parameters.TryGetItem("pGeaendertDatum") != null) absatzplanItem.GeaendertDatum = ConversionHelper.ToDateTime(parameters.TryGetItem("pGeaendertDatum").Value);

            return absatzplanItem;
        }
    }
}
