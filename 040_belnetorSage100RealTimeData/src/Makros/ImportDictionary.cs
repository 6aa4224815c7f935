/*
 * Copies dictionary entries, read from the global database for the culture in the optional
 * "_Sprache" parameter, into the company database. Any failure becomes a cancel carrying the
 * exception message.
 */
using System;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Integration.Data;


namespace belnetor.Sage100.RealTimeData.Makros
{
    public class ImportDictionary : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "ImportDictionary";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // TryGetItem and the null-conditional operators leave the culture null when
                // "_Sprache" is missing, instead of throwing.
                var culture = parameters.TryGetItem("_Sprache")?.Value?.ToString();
                var dictionaryList = DictionaryData.Get(this.Mandant.GlobalDevice.RealConnection(), this.Mandant.GlobalDevice.RealTransaction(), culture, "abaDictionaryTemplate");
                // Reads through the global device's connection and writes through the main
                // device's connection, each with that device's current transaction.
                DictionaryData.Save(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), dictionaryList, false);
                 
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
            return;
        }
    }
}
