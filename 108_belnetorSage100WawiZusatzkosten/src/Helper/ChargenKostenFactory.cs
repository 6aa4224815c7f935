/*
 * Recalculates the batch purchase prices of a document by calling a static method that is found at
 * runtime from an assembly and type name plus a method name. The method's return value is passed
 * back as the number of updated rows.
 */
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    internal static class ChargenKostenFactory
    {
        /// <summary>
        /// Kalkuliert die Chargenpreise im Beleg neu.
        /// </summary>
        /// <param name="man">Objekt vom Typ Mandant</param>
        /// <param name="belId">Beleg Id</param>
        /// <returns>Anzahl aktualisierte Zeilen</returns>
        public static int ChargenKostenRecalculateBelegChargenpreisEinkauf(Mandant man, int belId)
        {
            object RetVal;
            string asm = "belnetor.Sage100.Wawi.Chargenkosten, belnetor.Sage100.Wawi.Chargenkosten.Logic.BasicFunctions";
            string method = "RecalculateBelegChargenpreisEinkauf";
            try
            {
                // The argument order (Mandant, then document id) must match the parameters of the
                // target method.
                object[] parms = { man, belId };
                RetVal = ObjectFactory.ExecuteStaticMethod(asm, method, parms);
                // A null result counts as a failed call and is raised as OfficeLineException,
                // which the catch below logs.
                if (RetVal == null) throw new OfficeLineException("Aufruf der Methode '" + method + "' fehlgeschlagen.");

                // The unboxing cast succeeds only if the target returns a boxed int; any other
                // type throws InvalidCastException.
                return (int)RetVal;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // `throw;` rethrows the logged exception unchanged and keeps its original stack
                // trace for the caller.
                throw;
            }
        }
    }
}
