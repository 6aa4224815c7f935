using Entis = belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using System;
using Renlarex.OfficeLine.Wawi.BelegEngine;

using Renlarex.OfficeLine.Engine;

using Sag100 = Renlarex.OfficeLine.Data;

using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Helperklasse für Zusatzkosten; implementiert 'externe Callbackmethods' (aus der Customerkey DLL)
    /// </summary>
    public static class CommonMethodHelper
    {
        #region Methoden

        /// <summary>
        /// Wird am Ende des Belegspeichervorganges (UndoableMasterData(Beleg Type BA)-Klasse) ausgeführt.
        /// </summary>
        /// <param name="man">Der Mandant. Darf nicht null sein.</param>
        /// <param name="beleg">Der Beleg, aus welchem die Daten gespeichert werden. Darf nicht null sein.</param>
        /// <param name="saveMode">Legt fest, ob Beleg neu angelegt (DbActionType.Insert) oder verändert (DbActionType.Update) wird.</param>
        /// <param name="lockBeleg">Sperren durchführen oder überschreiben</param>
        /// <param name="useOwnTransaction">Mit eigener Transaktion arbeiten</param>
        /// <param name="errors">ApplicationStateInfo-Objekt - Status, ob Funktion ordnungsgemäss ausgeführt wurde, ob ein Fehler bzw. Information gesetzt ist</param>
        /// <returns>true - bei ordnungsgemäßer Verarbeitung; false - Fehlerinformation wurde bereitgestellt.</returns>
        /// <exception cref="System.ArgumentNullException">man - Der Wert darf nicht null sein. oder</exception>
        /// <exception cref="System.ArgumentNullException">beleg - Der Wert darf nicht null sein. oder</exception>
        /// <exception cref="System.ArgumentNullException">errors - Der Wert darf nicht null sein.</exception>
        public static bool ExecuteBelegAfterSave(Mandant man, Beleg beleg, ZkEnum.SaveMode saveMode, bool lockBeleg, bool useOwnTransaction,
                                                                                                                          ApplicationStateInfo errors)
        {
            // All three arguments are checked before any work is done, so a null input never
            // leaves a partly handled save.
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));
            if (errors == null) throw new ArgumentNullException(nameof(errors));

            bool success = default(bool);
            // The result of the save handling is passed through unchanged; details of any failure
            // are found in errors.
            success = BelegZusatzkostenHelper.BelegAfterSave(man, beleg, saveMode, lockBeleg, useOwnTransaction, errors);

            return success;
        }

        /// <summary>
        /// Wird nach dem Löschen des Belegs ausgeführt.
        /// </summary>
        /// <param name="man">Der Mandant. Darf nicht null sein.</param>
        /// <param name="beleg">Der gelöschte Beleg. Darf nicht null sein.</param>
        /// <param name="useOwnTransaction">Mit eigener Transaktion arbeiten</param>
        /// <param name="errors">ApplicationStateInfo-Objekt - Status, ob Funktion ordnungsgemäss ausgeführt wurde, ob ein Fehler bzw. Information gesetzt ist</param>
        /// <returns>true - bei ordnungsgemäßer Verarbeitung; false - Fehlerinformation wurde bereitgestellt.</returns>
        /// <exception cref="System.ArgumentNullException">man - Der Wert darf nicht null sein. oder</exception>
        /// <exception cref="System.ArgumentNullException">beleg - Der Wert darf nicht null sein. oder</exception>
        /// <exception cref="System.ArgumentNullException">errors - Der Wert darf nicht null sein.</exception>
        public static bool ExecuteBelegAfterDelete(Mandant man, Beleg beleg, bool useOwnTransaction,
                                                                                                                          ApplicationStateInfo errors)
        {
            // Same argument checks as the save hook, done before the delete handling runs.
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));
            if (errors == null) throw new ArgumentNullException(nameof(errors));

            bool success = default(bool);
            // The result is passed through unchanged; on false the failure details are in errors.
            success = BelegZusatzkostenHelper.BelegAfterDelete(man, beleg, useOwnTransaction, errors);

            return success;
        }


        /// <summary>
        /// Wird vor dem Stornieren des Belegs ausgeführt und entfernt die Zusatzkostenreferenzen des Belegs.
        /// </summary>
        /// <param name="man">Der Mandant. Darf nicht null sein.</param>
        /// <param name="beleg">Der Beleg. Darf nicht null sein.</param>
        /// <param name="errors">ApplicationStateInfo-Objekt - Status, ob Funktion ordnungsgemäss ausgeführt wurde, ob ein Fehler bzw. Information gesetzt ist</param>
        /// <returns>true - bei ordnungsgemäßer Verarbeitung.</returns>
        /// <exception cref="System.ArgumentNullException">man - Der Wert darf nicht null sein. oder</exception>
        /// <exception cref="System.ArgumentNullException">beleg - Der Wert darf nicht null sein. oder</exception>
        /// <exception cref="System.ArgumentNullException">errors - Der Wert darf nicht null sein.</exception>
        public static bool ExecuteBelegBeforeCancel(Mandant man, Beleg beleg, ApplicationStateInfo errors)
        {
            // errors is checked but never written here; the method returns true unless
            // ClearBelegZusatzkostenReferenzen throws.
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));
            if (errors == null) throw new ArgumentNullException(nameof(errors));

            // References are cleared before the cancel runs, so the cancelled document no longer
            // points at its extra costs.
            BasicFunctions.ClearBelegZusatzkostenReferenzen(man, beleg);

            return true;
        }

        #endregion
    }
}
