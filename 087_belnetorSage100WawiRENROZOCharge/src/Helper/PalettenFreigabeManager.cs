/*
 * Turns a pallet release, lock or special release into one status command and hands it to the
 * pallet release manager, optionally inside a transaction of its own. The three permission checks
 * only forward to the batch release manager with the same arguments. Every setter funnels into
 * Set, which fills the command with the user as both author and status user and the current time.
 * It then sets the status, and rolls back its own transaction if that call throws.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.RENROZO;
using FreigabeManager = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.FreigabeManager;
using PalettenFreigabe = belnetor.Sage100.Wawi.RENROZO.Paletten.FreigabeManager;
using PaletteCommand = belnetor.RENROZO.Paletten.FreigabeCommandItem;

namespace belnetor.Sage100.Wawi.RENROZO.Freigaben
{
    /// <summary>
    /// Release, lock and special release of one shipping unit (pallet) for 087's macros: the rights of the batch
    /// functions (086) and the pallet status command of the pallets (095), as ChargenFreigabeManager does for a batch.
    /// </summary>
    public static class PalettenFreigabeManager
    {
        public static bool HatBerechtigungPaletteFreigeben(Mandant man, string benutzer, out ApplicationStateInfo licErrors)
            => FreigabeManager.HatBerechtigungPaletteFreigeben(man, benutzer, out licErrors);

        public static bool HatBerechtigungPaletteSperrgrundAendern(Mandant man, string benutzer, bool freigabe, ApplicationStateInfo errors)
            => FreigabeManager.HatBerechtigungPaletteSperrgrundAendern(man, benutzer, freigabe, errors);

        public static bool HatBerechtigungPaletteSonderfreigabeAendern(Mandant man, string benutzer, bool freigabe, ApplicationStateInfo errors)
            => FreigabeManager.HatBerechtigungPaletteSonderfreigabeAendern(man, benutzer, freigabe, errors);

        /// <summary>
        /// A release carries no reason: code 0 and no text, measure or comment.
        /// </summary>
        public static void PaletteFreigeben(Mandant man, long versandeinheit, short belegJahr, bool useOwnTrans, string benutzer, ApplicationStateInfo errors)
            => Set(man, versandeinheit, belegJahr, FreigabeStatusCommand.Freigeben, 0, null, null, null, useOwnTrans, benutzer);

        /// <summary>
        /// A lock is the only call that passes a measure and a comment.
        /// </summary>
        public static void PaletteSperren(Mandant man, long versandeinheit, short belegJahr, short sperrgrund, string sperrgrundBezeichnung, string massnahme, string kommentar, bool useOwnTrans, string benutzer, ApplicationStateInfo errors)
            => Set(man, versandeinheit, belegJahr, FreigabeStatusCommand.Sperren, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, useOwnTrans, benutzer);

        /// <summary>
        /// The special release code travels in the same Grund field that a lock uses for its
        /// reason.
        /// </summary>
        public static void PaletteSonderfreigabe(Mandant man, long versandeinheit, short belegJahr, short sonderfreigabe, string sonderfreigabeBezeichnung, bool useOwnTrans, string benutzer, ApplicationStateInfo errors)
            => Set(man, versandeinheit, belegJahr, FreigabeStatusCommand.Sonderfreigabe, sonderfreigabe, sonderfreigabeBezeichnung, null, null, useOwnTrans, benutzer);

        private static void Set(Mandant man, long versandeinheit, short belegJahr, FreigabeStatusCommand status, int grund, string grundBezeichnung, string massnahme, string kommentar, bool useOwnTrans, string benutzer)
        {
            // Grund holds either the lock reason or the special release code, depending on the
            // status command.
            var command = new PaletteCommand
            {
                Mandant = man.Id, Versandeinheit = versandeinheit, BelegJahr = belegJahr, FreigabeStatusNeu = status,
                Grund = grund, GrundBezeichnung = grundBezeichnung, Massnahme = massnahme, Kommentar = kommentar,
                Benutzer = benutzer, StatusBenutzer = benutzer, StatusDatum = DateTime.Now, ReQueryNewStatus = false
            };
            // Stays true only between a begin and its commit, so the finally block rolls back just
            // a transaction this method started and did not commit. With useOwnTrans false the
            // caller's transaction is never touched.
            bool commit = false;
            try
            {
                if (useOwnTrans) { man.MainDevice.GenericConnection.BeginTransaction(); commit = true; }
                new PalettenFreigabe(man).SetFreigabeStatus(command);
                // Resetting the flag after commit keeps the finally block from rolling back a
                // committed transaction.
                if (commit) { man.MainDevice.GenericConnection.CommitTransaction(); commit = false; }
            }
            finally
            {
                // Runs when SetFreigabeStatus or the commit threw after this method began the
                // transaction; the exception still propagates to the caller.
                if (commit) man.MainDevice.GenericConnection.RollbackTransaction();
            }
        }
    }
}
