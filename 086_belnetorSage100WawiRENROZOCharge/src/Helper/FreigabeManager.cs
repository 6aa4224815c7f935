using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Properties;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
    /// <summary>
    /// Static permission checks for batch and pallet actions. Each check stops at the first missing
    /// right and leaves the reason in the ApplicationStateInfo that was passed in or returned.
    /// </summary>
    public class FreigabeManager
    {
        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um eine fälschlich freigegebene
        /// Charge wieder unbeprobt zu setzen
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        /// <param name="mitPaletten">true, wenn die Charge Bestandteil von mindestens einer Palette ist</param>
        public static bool HatBerechtigungChargeUnbeprobt(Mandant man, string benutzer, bool mitPaletten, out ApplicationStateInfo licErrors)
        {
            // A new error list on every call, so the caller only sees the reasons from this check.
            licErrors = new ApplicationStateInfo();

            // The licence is checked before the user right, so a missing licence ends the check
            // without asking for the permission. This is the same batch release licence that
            // releasing uses.
            if (!LicenseProvider.LizenzPruefungVollversion(man, ConstantsRvb.Lizenzierung.SecurityApps.WawiRvbButtonChargenfreigabe, Resources.ActionChargeFreigeben, licErrors))
            {
                TraceLog.LogError(licErrors.GetDescriptionSummary());
                return false;
            }
            // HatBerechtigungChargenFunktion only appends the error and does not log, so the
            // summary is logged here.
            if (!HatBerechtigungChargenFunktion(man, benutzer, ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeUnbeprobt, 
                ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeUnbeprobt, licErrors))
            {
                TraceLog.LogError(licErrors.GetDescriptionSummary());
                return false;
            }

            // The pallet licence is required only when the batch belongs to a pallet. Without
            // pallets, a batch passes after the first two checks.
            if (mitPaletten)
            {
                if (!LicenseProvider.LizenzPruefungVollversion(man, ConstantsRvb.Lizenzierung.SecurityApps.WawiRvbPalettenfreigabe, Resources.ActionPaletteFreigeben, licErrors))
                {
                    TraceLog.LogError(licErrors.GetDescriptionSummary());
                    return false;
                }
            }
            return true;
        }


        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um eine Charge oder Paletteneinheit freizugeben
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        /// <param name="mitPaletten">true, wenn die Charge Bestandteil von mindestens einer Palette ist</param>
        public static bool HatBerechtigungChargeFreigeben(Mandant man, string benutzer, bool mitPaletten, out ApplicationStateInfo licErrors)
        {
            licErrors = new ApplicationStateInfo();

            // Same order as for resetting to untested: batch licence, then user right, then pallet
            // licence.
            if (!LicenseProvider.LizenzPruefungVollversion(man, ConstantsRvb.Lizenzierung.SecurityApps.WawiRvbButtonChargenfreigabe, Resources.ActionChargeFreigeben, licErrors))
            {
                TraceLog.LogError(licErrors.GetDescriptionSummary());
                return false;
            }
            if (!HatBerechtigungChargenFunktion(man, benutzer, ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeFreigeben, 
                ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeFreigeben, licErrors))
            {
                TraceLog.LogError(licErrors.GetDescriptionSummary());
                return false;
            }

            if (mitPaletten)
            {
                if (!LicenseProvider.LizenzPruefungVollversion(man, ConstantsRvb.Lizenzierung.SecurityApps.WawiRvbPalettenfreigabe, Resources.ActionPaletteFreigeben, licErrors))
                {
                    TraceLog.LogError(licErrors.GetDescriptionSummary());
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um für eine Charge den Sperrgrund zu ändern
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        /// <param name="freigabe">true, wenn die Charge (bei Sonderfreigabe) freigegeben wird oder false, wenn die Charge gesperrt ist</param>
        public static bool HatBerechtigungChargeSperrgrundAendern(Mandant man, string benutzer, bool freigabe, ApplicationStateInfo errors)
        {
            return HatBerechtigungChargePaletteSperrgrundAendern(man, benutzer, freigabe, false, errors);
        }

        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um für eine Charge eine Sonderfreigabe zu ändern/löschen
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        /// <param name="freigabe">true, wenn die Charge freigegeben wird oder false, wenn die Charge gesperrt ist</param>
        public static bool HatBerechtigungChargeSonderfreigabeAendern(Mandant man, string benutzer, bool freigabe, ApplicationStateInfo errors)
        {
            return HatBerechtigungChargePaletteSonderfreigabeAendern(man, benutzer, freigabe, false, errors);
        }

        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um eine Palette freizugeben
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        public static bool HatBerechtigungPaletteFreigeben(Mandant man, string benutzer, out ApplicationStateInfo licErrors)
        {
            // Releasing a pallet needs the pallet licence plus the same batch release right. No
            // separate pallet right is checked.
            licErrors = new ApplicationStateInfo();

            if (!LicenseProvider.LizenzPruefungVollversion(man, ConstantsRvb.Lizenzierung.SecurityApps.WawiRvbPalettenfreigabe, Resources.ActionPaletteFreigeben, licErrors))
            {
                TraceLog.LogError(licErrors.GetDescriptionSummary());
                return false;
            }
            if (!HatBerechtigungChargenFunktion(man, benutzer, ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeFreigeben, 
                ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeFreigeben, licErrors))
            {
                TraceLog.LogError(licErrors.GetDescriptionSummary());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um für eine Palette den Sperrgrund zu ändern
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        /// <param name="freigabe">true, wenn die Palette (bei Sonderfreigabe) freigegeben wird oder false, wenn die Palette gesperrt ist</param>
        public static bool HatBerechtigungPaletteSperrgrundAendern(Mandant man, string benutzer, bool freigabe, ApplicationStateInfo errors)
        {
            return HatBerechtigungChargePaletteSperrgrundAendern(man, benutzer, freigabe, true, errors);
        }

        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um für eine Palette eine Sonderfreigabe zu ändern/löschen
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        /// <param name="freigabe">true, wenn die Palette freigegeben wird oder false, wenn die Palette gesperrt ist</param>
        public static bool HatBerechtigungPaletteSonderfreigabeAendern(Mandant man, string benutzer, bool freigabe, ApplicationStateInfo errors)
        {
            return HatBerechtigungChargePaletteSonderfreigabeAendern(man, benutzer, freigabe, true, errors);
        }

        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um für eine Charge bzw. Palette den Sperrgrund zu ändern
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        /// <param name="freigabe">true, wenn Charge/Palette (bei Sonderfreigabe) freigegeben wird oder false, wenn Charge/Palette gesperrt ist</param>
        /// <param name="isPalette">true, wenn Palette behandelt wird false, wenn Charge behandelt wird</param>
        private static bool HatBerechtigungChargePaletteSperrgrundAendern(Mandant man, string benutzer, bool freigabe, bool isPalette, ApplicationStateInfo errors)
        {
            // Pallets use the form id with the suffix "_1", so rights for batch and pallet block
            // reasons are granted separately.
            string winId = "abaFrmMainSperrgruende";
            if (isPalette) winId = "abaFrmMainSperrgruende_1";

            try
            {
                // Releasing needs update rights on the form. Only setting a block reason needs
                // read rights.
                if (freigabe)
                {         
                    //Freigabe => entspr. wird eine Stufe vorher kein Sperrgrund gesetzt
                    //=> Berechtigung für "Sperrgrund setzen" notwendig,
                    //da diese Aktion (diese Form für Sperrgrundzuordnung) nicht mehr aufgerufen wird
                    //(ist also eine "indirekte" Sperrgrundänderung)
                    string actionName = Resources.ActionChargenSperrgrundFreigeben;

                    if (!man.Security.ValidateUserPrivilegeUpdate(winId, "Form", benutzer, man.Id))
                    {
                        // 25020 is used for every missing right in this class, so callers can tell
                        // the action only from the message text.
                        errors.AppendError(25020, string.Format(Resources.ErrKeineBerechtigung_X0, actionName));
                        TraceLog.LogError(errors.GetDescriptionSummary());
                        return false;
                    }
                }
                else
                {
                    string actionName = Resources.ActionChargenSperrgrundSetzen;

                    // Setting a block reason needs only read rights on the block reason form.
                    if (!man.Security.ValidateUserPrivilegeRead(winId, "Form", benutzer, man.Id))
                    {
                        errors.AppendError(25020, string.Format(Resources.ErrKeineBerechtigung_X0, actionName));
                        TraceLog.LogError(errors.GetDescriptionSummary());
                        return false;
                    }

                }

                return true;
            }
            catch (Exception ex)
            {
                // Any exception from the security layer is logged and rethrown with its original
                // stack trace, so the caller still has to handle it.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Prüft, ob die nötigen Berechtigungen vorhanden sind, um für eine Charge bzw. Palette eine Sonderfreigabe zu ändern/löschen
        /// </summary>
        /// <param name="man">aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">aktueller Benutzer</param>
        /// <param name="freigabe">true, wenn Charge/Palette freigegeben wird oder false, wenn gesperrt ist</param>
        /// <param name="isPalette">true, wenn Palette behandelt wird false, wenn Charge behandelt wird</param>
        private static bool HatBerechtigungChargePaletteSonderfreigabeAendern(Mandant man, string benutzer, bool freigabe, bool isPalette, ApplicationStateInfo errors)
        {
            // Pallets use the form id with the suffix "_1", separate from the batch special
            // release form.
            string winId = "abaFrmMainSonderfreigaben";
            if (isPalette) winId = "abaFrmMainSonderfreigaben_1";

            try
            {
                // The rights are reversed compared with block reasons. Granting a special release
                // needs only read rights, while deleting one needs update rights.
                if (freigabe)
                {                   
                    string actionName = Resources.ActionChargenSonderfreigabeSetzen;

                    if (!man.Security.ValidateUserPrivilegeRead(winId, "Form", benutzer, man.Id))
                    {
                        errors.AppendError(25020, string.Format(Resources.ErrKeineBerechtigung_X0, actionName));
                        TraceLog.LogError(errors.GetDescriptionSummary());
                        return false;
                    }
                }
                else
                {
                    string actionName = Resources.ActionChargenSonderfreigabeLoeschen;

                    if (!man.Security.ValidateUserPrivilegeUpdate(winId, "Form", benutzer, man.Id))
                    {
                        errors.AppendError(25020, string.Format(Resources.ErrKeineBerechtigung_X0, actionName));
                        TraceLog.LogError(errors.GetDescriptionSummary());
                        return false;
                    }

                }
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Prüft das Recht auf Chargenfunktionen aufgrund der übergebenen Parameter.
        /// </summary>
        /// <param name="man">Aktuelles Mandant-Objekt</param>
        /// <param name="benutzer">Aktueller Benutzer</param>
        /// <param name="securityPermission">Chargenfunktion-Recht</param>
        /// <param name="securityOption">Chargenfunktion-OP</param>
        /// <param name="errors">Fehlerliste</param>
        private static bool HatBerechtigungChargenFunktion(Mandant man, string benutzer, ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum securityPermission, 
                                                            ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum securityOption, ApplicationStateInfo errors)
        {

            // Both names are resolved outside the try block, so an enum value without a mapping
            // throws NotSupportedException without being logged here.
            string permission = GetChargenFunctionsSecurityPermissionName(securityPermission);
            string option = GetChargenFunctionsSecurityOptionName(securityOption);

            try
            {
                // The description is read before the privilege check so that the error text shows
                // the permission's readable name instead of its key.
                string description = man.Security.Permissions[permission].Description;

                // Same call as for forms, with the permission key in place of the form id and the
                // option name in place of "Form".
                if (!man.Security.ValidateUserPrivilegeRead(permission, option, benutzer, man.Id))
                {
                    // No logging here. The callers log the error summary after a false result.
                    errors.AppendError(25020, string.Format(Resources.ErrKeineBerechtigung_X0, description));
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Maps each permission enum value to its permission key. Values without a case throw
        /// NotSupportedException instead of checking an unknown key.
        /// </summary>
        private static string GetChargenFunctionsSecurityPermissionName(ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum securityPermissionId)
        {
            switch (securityPermissionId)
            {
                case ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeSperren: return "dalnoViaverwaltung.Funktionen.Charge.Sperren";
                case ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeFreigeben: return "dalnoViaverwaltung.Funktionen.Charge.Freigeben";
                case ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeSonderfreigabe: return "dalnoViaverwaltung.Funktionen.Charge.Sonderfreig";
                case ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeInaktivSetzen: return "dalnoViaverwaltung.Funktionen.Charge.InaktivSetz";
                default: throw new NotSupportedException("Berechtigung für SecurityPermissionID " + securityPermissionId.ToString() + " nicht unterstützt.");
            }
        }

        /// <summary>
        /// Option names that belong to the permission keys above. Callers pass the two enums as a
        /// matching pair, for example Freigeben with Freigeben.
        /// </summary>
        private static string GetChargenFunctionsSecurityOptionName(ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum securityOptionId)
        {
            switch (securityOptionId)
            {
                case ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeSperren: return "Sperren";
                case ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeFreigeben: return "Freigeben";
                case ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeSonderfreigabe: return "Sonderfreigabe";
                case ChargenConstants.ChargenBerechtigungen.ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeInaktivSetzen: return "InaktivSetzen";
                default: throw new NotSupportedException("Berechtigung für SecurityOptionID " + securityOptionId.ToString() + " nicht unterstützt.");
            }
        }
    }
}
