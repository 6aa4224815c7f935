using System;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Data;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.KundenhierarchieGrundlagen
{
    /// <summary>
    /// Makro, um Kundenhierarchie-Daten auf setzen.
    /// </summary>
    public class AusHierarchieEntfernenMakro : MacroProcessBase
    {
        /// <summary>
        /// Name des Makros.
        /// </summary>
        protected override string Name => "AusHierarchieEntfernenMakro";

        /// <summary>
        /// Methode, um die KH vom selektierten Datensatz zu lösen.
        /// </summary>
        /// <param name="parameters">Nicht benutzt.</param>
        /// <param name="cancel">Setzen sie es auf true, wenn es einen fehler gab.</param>
        /// <param name="cancelMessage">Fehlermeldung im Fehlerfall, bzw. OK.</param>
        /// <returns>Nicht benutzt.</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Each parameter holds one value per selected row, separated by ';'. The same position
            // in each array belongs to the same row.
            try
            {
                // A missing parameter value fails here and is reported as a cancel by the outer
                // catch.
                string[] ebene = parameters.TryGetItem("_Ebene").Value.Split(';');
                string[] intzentrale = parameters.TryGetItem("_IntZentrale").Value.Split(';');
                string[] zentrale = parameters.TryGetItem("_Zentrale").Value.Split(';');
                string[] kontor = parameters.TryGetItem("_Kontor").Value.Split(';');
                string[] kundenbereich = parameters.TryGetItem("_Kundenbereich").Value.Split(';');
                string[] adressnummer = parameters.TryGetItem("_Adressnummer").Value.Split(';');

                // The loop is driven by the length of ebene; the other arrays must have at least
                // as many entries, otherwise indexing throws and the rows already processed stay
                // updated.
                for (int index = 0; index < ebene.Length; index++)
                {
                    // All four hierarchy fields are cleared on every address of the Mandant that
                    // matches the chosen level. Removing a Zentrale therefore detaches every
                    // address below it, not only the selected row.
                    string sqlquery = $@"UPDATE ELBELORAdressen set USER_intZentrale = null, USER_Zentrale = null, USER_Kontor = null, USER_Kunde = null 
                                         WHERE Mandant = {Mandant.Id} AND ";

                    // in Abhängigkeit der Ebene wird das Update vorbereitet
                    if (ebene[index] == "Int. Zentrale")
                    {
                        sqlquery += "USER_intZentrale = " + SqlStrings.ToSqlString(intzentrale[index]);
                    }
                    else if (ebene[index] == "Zentrale")
                    {
                        sqlquery += "USER_Zentrale = " + SqlStrings.ToSqlString(zentrale[index]);
                    }
                    else if (ebene[index] == "Kontor")
                    {
                        sqlquery += "USER_Kontor = " + SqlStrings.ToSqlString(kontor[index]);
                    }
                    else if (ebene[index] == "Kundenbereich")
                    {
                        sqlquery += "USER_Kunde = " + SqlStrings.ToSqlString(kundenbereich[index]);
                    }
                    else if (ebene[index] == "Kunde")
                    {
                        sqlquery += " Adresse = " + SqlStrings.ToSqlString(adressnummer[index]);
                    }
                    else
                    {
                        // Unknown level names clear the statement, so that row is skipped rather
                        // than failing.
                        sqlquery = "";
                    }

                    // UPDATE wird nur ausgeführt, wenn UPDATE-Statement nicht leer ist
                    try
                    {
                        if (!sqlquery.IsEmpty())
                        {
                            // Each row runs as its own statement; a failure here leaves earlier
                            // rows already cleared.
                            GenericDeviceDapper.Execute(Mandant.MainDevice, sqlquery);
                        }
                    }
                    catch (Exception)
                    {
                        throw;
                    }

                }

                // The process worked out OK, no cancel
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception x)
            {
                // Here, something went wrong, so cancel = true
                cancel = true;
                cancelMessage = x.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Diese Methode ist in diesem Beispiel nicht notwendig.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
