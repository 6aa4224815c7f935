using System;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Data;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.KundenhierarchieGrundlagen
{
    /// <summary>
    /// Makro, um Kundenhierarchie-Daten von Adressen auf Belege zu uebertragen.
    /// </summary>
    public class AufBelegeUebertragenMakro : MacroProcessBase
    {
        /// <summary>
        /// Name des Makros.
        /// </summary>
        protected override string Name => "AufBelegeUebertragenMakro";

        /// <summary>
        /// Diese Methode overridet die dazugehoerige Klasse in /Renlarex.OfficeLine.Shared/RealTimeData/MacroProcess/MacroProcessBase.
        /// 
        /// Kundenhierarchiedaten von Adressen auf Belege uebertragen.
        /// </summary>
        /// <param name="parameters">Nicht benutzt.</param>
        /// <param name="cancel">Setzen sie es auf true, wenn es einen fehler gab.</param>
        /// <param name="cancelMessage">Fehlermeldung im Fehlerfall, bzw. OK.</param>
        /// <returns>Nicht benutzt.</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Copies the hierarchy fields of every address onto all sales documents of the current
            // Mandant, matched by A0AdressNr. No parameter narrows the selection.
            try
            {
                // All four fields are always overwritten, including with null where the address
                // has none. Documents whose address number has no matching address stay untouched
                // because of the inner join.
                string sqlquery = @"UPDATE KHKVKBelege 
                            SET KHKVKBelege.USER_intZentrale = ELBELORAdressen.USER_intZentrale, KHKVKBelege.USER_Zentrale = ELBELORAdressen.USER_Zentrale, 
                                KHKVKBelege.USER_Kontor = ELBELORAdressen.USER_Kontor, KHKVKBelege.USER_Kunde = ELBELORAdressen.USER_Kunde
                            FROM KHKVKBelege
                            INNER JOIN ELBELORAdressen ON ELBELORAdressen.Mandant = KHKVKBelege.Mandant 
                                AND ELBELORAdressen.Adresse = KHKVKBelege.A0AdressNr
                            WHERE KHKVKBelege.Mandant = @Mandant ";

                try
                {
                    // The Mandant is passed as a query parameter, not written into the SQL text.
                    GenericDeviceDapper.Execute(Mandant.MainDevice, sqlquery, new { Mandant = Mandant.Id });
                }
                catch (Exception)
                {
                    throw;
                }

                // The process worked out OK, no cancel
                cancel = false;
                cancelMessage = string.Empty;
                // On success the message is left empty instead of carrying a count.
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
