using System;
using System.CodeDom;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.OfficeLine.Wawi.abaTools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Enthält die allgemeine Lizenzprüfung.
    /// </summary>
    internal static class Security
    {
        // Semaphore-Variablenpräfix
        private const string SecSemaphorePrefix = "oAddIn";
        /// <summary>
        /// These constants go unchanged into bInit and form the version key 9.0.5 with 10 demo
        /// days.
        /// </summary>
        private const short SecDemoDays = 10;

        // Versionsschlüssel
        private const short SecVersionRevision = 5;
        private const bool SecClient = false;
        private const bool SecVersionArt = true;
        private const short SecVersionMajor = 9;
        private const short SecVersionMinor = 0;
        private const string SecLimitText = "";

        public struct SecurityAppNames
        {
            public const string ZusatzkostenPreiskalkulation = "Zusatzkosten mit Preiskalkulation";
            public const string ZusatzkostenBelegzuordnung = "Zusatzkosten mit Belegzuordnung";
            public const string Chargenkosten = "Chargenkosten";
        }

        /// <summary>
        /// Holt den Applikationsnamen anhand der SecurityApp
        /// </summary>
        public static string SecurityAppName(ZkEnum.SecurityApps securityApp)
        {
            switch (securityApp)
            {
                case ZkEnum.SecurityApps.SecurityAppZusatzkostenPreiskalkulation:
                    return SecurityAppNames.ZusatzkostenPreiskalkulation;

                case ZkEnum.SecurityApps.SecurityAppZusatzkostenBelegzuordnung:
                    return SecurityAppNames.ZusatzkostenBelegzuordnung;

                case ZkEnum.SecurityApps.SecurityAppChargenkosten:
                    return SecurityAppNames.Chargenkosten;
            }

            // Wir liefern einen leeren Namen wenns nicht klappt.
            return "";
        }

        /// <summary>
        /// Ruft eine Lizenzprüfung auf.
        /// </summary>
        public static bool LicValid(Mandant man, ZkEnum.SecurityApps securityApp, ref object addIn, bool silentValidation, ApplicationStateInfo errors)
        {
            bool retval;
            abaLicense license;
            LicErrorCollection licErrors = new LicErrorCollection();
            if (man.ParameterBag == null) man.ParameterBag = new ParameterBag();

            // Wenn noch kein Obkt. in der Applikation erstellt wurde.
            if (addIn == null)
            {
                // Suchen wir zuerst in der Mandanten-ParamaterBag nach einem vorhandenen Obkt.
                if (man.ParameterBag.ExistParameter(SecSemaphorePrefix + Convert.ToString(securityApp)))
                    addIn = man.ParameterBag.ObjectValues[SecSemaphorePrefix + Convert.ToString(securityApp)];

                // Es wurde nichts gefunden, oder noch nichts erstellt. Wir überprüfen also die Lizenz manuell.
            }

            // Validate license
            license = GetLicense(man, securityApp, ref addIn, silentValidation, errors);
            if (errors == null) errors = new ApplicationStateInfo();



            // GetLicense returns null only when bInit fails and silentValidation is false. The
            // message box has then already been shown.
            if (license == null)
            {
                return false;
            }
            else
            {
                // Lizenz holen
                retval = license.bValidate(ref addIn, silentValidation, ref licErrors);

                // Wurde das erzeugte bzw. zum wiederverwendeten Obkt. in der Mandanten-ParameterBag abgelegt?
                if (!man.ParameterBag.ExistParameter(SecSemaphorePrefix + Convert.ToString(securityApp)))
                    man.ParameterBag.ObjectValues[SecSemaphorePrefix + Convert.ToString(securityApp)] = addIn;

                // Falls das Obkt. null ist. Kann sein, dass das nicht geklappt hat.
                if (man.ParameterBag.ObjectValues[SecSemaphorePrefix + Convert.ToString(securityApp)] == null)
                    man.ParameterBag.ObjectValues[SecSemaphorePrefix + Convert.ToString(securityApp)] = addIn;

                // Falls nicht alles geklappt hat, dann werden die Fehlermeldungne auch protull.
                ConvertLicError2ApplicationStateInfo(ref licErrors, errors);
                return retval;
            }
        }

        /// <summary>
        /// Liefere eine Lizenzorbk. zurück
        /// </summary>
        public static abaLicense GetLicense(Mandant man, ZkEnum.SecurityApps securityApp, ref object addIn, bool silentValidation, ApplicationStateInfo errors)
        {
            abaLicense license = new abaLicense();
            LicErrorCollection licErrors = new LicErrorCollection();
            if (errors == null) errors = new ApplicationStateInfo();

            // Initialisiere Lizenz
            if (license.bInit(man, (short)securityApp, SecurityAppName(securityApp), SecVersionMajor, SecVersionMinor, SecVersionRevision,
                              SecDemoDays, SecClient, SecVersionArt, SecLimitText, licErrors) == false)
            {
                // With silent validation a failed bInit does not stop here. bRead still runs and
                // the licence is returned, and the init errors end up in errors instead of a
                // message box.
                if (silentValidation == false)
                {
                    // Falls nicht alles geklappt hat, dann wird die Meldung auch angezeigt.
                    System.Windows.Forms.MessageBox.Show(licErrors.sDescription(), Properties.Resources.Str_Lizenzprüfung, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    return null;
                }
            }


            // Read license levels
            license.bRead(licErrors);
            // licErrors is shared by bInit and bRead, so errors from both steps are copied here.
            ConvertLicError2ApplicationStateInfo(ref licErrors, errors);
            return license;
        }

        /// <summary>
        /// Setzt über die Security-Klasse eine Lizenzprüfung an.
        /// </summary>
        public static void LicenseEdit(Mandant man, ZkEnum.SecurityApps lSecurityApp, ApplicationStateInfo errors)
        {
            abaLicense license;
            // addIn starts as null, so the edit works on a fresh licence and not on the object
            // cached in the ParameterBag.
            object security = null;

            // Lizenz holen
            license = GetLicense(man, lSecurityApp, ref security, false, errors);
            if (license == null) return;
            license.Edit();
        }

        /// <summary>
        /// Setzt eine Security-Klasse zurück
        /// </summary>
        public static void ResetSecurity(Mandant man, ZkEnum.SecurityApps lSecurityApp)
        {
            if (man.ParameterBag == null) return;
            if (man.ParameterBag.ExistParameter(SecSemaphorePrefix + Convert.ToString(lSecurityApp)))
            {
                // The cached object must implement IDisposable, or this cast throws
                // InvalidCastException. The entry itself stays in the ParameterBag after Dispose.
                var objekt = (IDisposable)man.ParameterBag.ObjectValues[SecSemaphorePrefix + Convert.ToString(lSecurityApp)];
                objekt.Dispose();
            }
        }

        private static void ConvertLicError2ApplicationStateInfo(ref LicErrorCollection licerrors, ApplicationStateInfo errors)
        {
            LicErrorItem licerror;
            if (errors == null) errors = new ApplicationStateInfo();
            if (licerrors == null) return; // Keine Fehler.


            // An empty collection adds nothing. Every item is added with severity Error whatever
            // its number.
            for (int i = 0; i <= licerrors.nCount - 1; i++)
            {
                licerror = licerrors.oItem(ref i);
                errors.Add(licerror.lNumber, licerror.sDescription, licerror.sSource, ApplicationStateSeverity.Error);
            }
        }
    }
}
