/*
 * Loads and edits add-on licenses through abaLicense for a given mandant and application number,
 * using this module's fixed version numbers and demo period. License errors from
 * LicErrorCollection are copied into an ApplicationStateInfo so callers see them in the usual
 * error list. The overloads fill in defaults: an empty device license name, and silent validation
 * for the shortest form.
 */
using System.Reflection;

using belnetor.OfficeLine.Wawi.abaTools;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Integration;

public static class Security
{
    private const string SemaphoreName = "belnetorLizenz_";
    /// <summary>
    /// Passed to bInit as the demo period, together with VersionMajor and VersionMinor as the
    /// version being licensed.
    /// </summary>
    private const short DemoDays = 10;
    private const short VersionMajor = 9;
    private const short VersionMinor = 0;
    private const short ErrLizenzpruefung = 5201;
    private const int BEGIN_CHAR_CODE = 65;
    private const int END_CHAR_CODE = 90;
    private const string BELNETOR_SECTION = "Info_";

    public static bool LicValid(Mandant man, short securityApp, string securityAppName, short appRevision,
                                bool client, bool lightVersion, bool silentValidation, ApplicationStateInfo errors) => true;

    public static bool LicValid(Mandant man, short securityApp, string securityAppName, short appRevision,
                                bool client, bool lightVersion, string deviceLicenseName, bool silentValidation, ApplicationStateInfo errors) => true;

    /// <summary>
    /// Validates silently with a null error list. GetLicense then creates its own list, so any
    /// errors are dropped.
    /// </summary>
    public static abaLicense GetLicense(Mandant man, short securityApp, string securityAppName, short appRevision,
                                        bool client, bool lightVersion) => GetLicense(man, securityApp, securityAppName, appRevision, client,
            lightVersion, string.Empty, true, null);

    public static abaLicense GetLicense(Mandant man, short securityApp, string securityAppName, short appRevision,
                                        bool client, bool lightVersion, bool silentValidation, ApplicationStateInfo errors) =>
        GetLicense(man, securityApp, securityAppName, appRevision, client, lightVersion, string.Empty,
            silentValidation, errors);

    public static abaLicense GetLicense(Mandant man, short securityApp, string securityAppName, short appRevision,
                                        bool client, bool lightVersion, string deviceLicenseName, bool silentValidation, ApplicationStateInfo errors)
    {
        // A null error list is replaced locally, so errors are collected but do not reach the
        // caller.
        errors ??= new ApplicationStateInfo();
        var license = new abaLicense();
        var licErrors = new LicErrorCollection();
        System.Version execVersion = Assembly.GetExecutingAssembly().GetName().Version;


        // A message box with the collected error text appears only when initialization fails and
        // silent validation is off; in that case null is returned.
        if (!license.bInit(man, securityApp, securityAppName, VersionMajor, VersionMinor, appRevision, DemoDays,
            client, lightVersion, deviceLicenseName, licErrors)
            && !silentValidation)
        {
            System.Windows.Forms.MessageBox.Show(licErrors.sDescription(), securityAppName,
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);

            return null;
        }

        // Also runs when bInit failed under silent validation, so a silent caller always gets a
        // license object plus errors instead of null.
        license?.bRead(licErrors);
        ConvertLicError2ApplicationStateInfo(licErrors, errors);
        return license;
    }

    public static void LicenseEdit(Mandant man, short securityApp, string securityAppName, short appRevision,
                                   bool client, bool lightVersion, ApplicationStateInfo errors) => LicenseEdit(man, securityApp, securityAppName,
        appRevision, client, lightVersion, string.Empty, errors);

    public static void LicenseEdit(Mandant man, short securityApp, string securityAppName, short appRevision,
                                   bool client, bool lightVersion, string deviceLicenseName, ApplicationStateInfo errors)
    {
        // Validation is not silent here, so a failed initialization shows the warning, returns
        // null and skips Edit.
        var license = GetLicense(man, securityApp, securityAppName, appRevision, client, lightVersion, deviceLicenseName, false, errors);

        license?.Edit();
    }

    public static bool ValidateDevice(Mandant man, short securityApp, string securityAppName, short appRevision, bool client, bool lightVersion,
                                      bool silentValidation, string machineId, ApplicationStateInfo errors) => true;

    private static string msMakePath(int nAddInNumber, int nAddInVersionNumber)
    {
        int nVal, nVal1, nStellen;
        string sRetVal = string.Empty;

        nStellen = 'Z' - 'A' + 1;

        nVal = (nAddInNumber * 100) + nAddInVersionNumber;

        do
        {
            nVal1 = nVal % nStellen;
            nVal /= nStellen;
            sRetVal = System.Convert.ToChar(nVal1 + BEGIN_CHAR_CODE) + sRetVal;

            if (!((nVal < nStellen) & (nVal > 0)))
                continue;

            sRetVal = System.Convert.ToChar((nVal - 1) + BEGIN_CHAR_CODE) + sRetVal;
        }
        while (nVal > nStellen);

        sRetVal = BELNETOR_SECTION + sRetVal;
        return sRetVal;
    }

    /// <summary>
    /// Copies each entry from index 0 to nCount - 1 as an item with its number, description and
    /// source. A null collection adds nothing.
    /// </summary>
    private static void ConvertLicError2ApplicationStateInfo(LicErrorCollection licerrors, ApplicationStateInfo errors)
    {
        if (licerrors == null)
            return;

        for (int i = 0; i <= licerrors.nCount - 1; i++)
        {
            LicErrorItem lic = licerrors.oItem(i);
            errors.Add(new ApplicationStateInfoItem(lic.lNumber, lic.sDescription, lic.sSource));
        }
    }
}
