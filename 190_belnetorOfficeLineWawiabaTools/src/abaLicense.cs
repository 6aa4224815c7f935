/*
 * Holds the licence state of one add-on for one company. bInit reads the best-matching abaLizenzen
 * row over the company's main connection and fills the public licence fields. It then checks
 * expiry, version and key in turn, adding one message and returning false at the first failure.
 * bRead, bValidate, bIstVollversion and Edit read only the state the last bInit left in _valid, so
 * bInit has to run first; before it, bRead reports the licence as not initialized.
 */
using System;
using System.Data;
using System.Globalization;
using Renlarex.OfficeLine.Engine;

namespace belnetor.OfficeLine.Wawi.abaTools
{
    /// <summary>
    /// The licence of one add-on (security application number) for a company.
    /// bInit looks the licence up in abaLizenzen (SoftwareId = application number) and checks its
    /// version, its expiry and its licence key. The key is signed by the vendor's licence service; this
    /// build holds no means to verify such a signature, so every key is refused: without a licence
    /// that can be verified no check passes (bInit, bRead and bValidate return false).
    /// </summary>
    public class abaLicense
    {
        /// <summary>
        /// Every message this class adds carries this number, with the source "abaLicense".
        /// </summary>
        public const int ErrLizenzpruefung = 5201;
        private const string Source = "abaLicense";

        /// <summary>
        /// _initialized is set by the first bInit and never cleared. It only decides which message
        /// bRead writes.
        /// </summary>
        private bool _initialized;
        /// <summary>
        /// _valid is cleared at the start of every bInit and set only after all checks pass.
        /// </summary>
        private bool _valid;

        /// <summary>
        /// sSoftwareName, nSoftwareId and nDemoTageMax are set on every bInit call. The fields read
        /// from the table change only when a row is found, so after a later call that finds no row
        /// they keep the earlier values.
        /// </summary>
        public string sSoftwareName { get; private set; }
        public short nSoftwareId { get; private set; }
        public string sLizenznehmer { get; private set; }
        public DateTime? dGueltigBis { get; private set; }
        public int nLimit { get; private set; }
        public bool bDemo { get; private set; }
        public bool istTemporaer => bDemo;
        public bool bIstVollversion => _valid && !bDemo;
        public int nDemoTageMax { get; private set; }
        public int nDemoTageBenutzt { get; private set; }
        public LicAdresse oAdresse { get; } = new LicAdresse();

        public bool bInit(Mandant man, int securityApp, string securityAppName, int versionMajor, int versionMinor, int revision,
                          int demoDays, bool client, bool lightVersion, string deviceLicenseName, LicErrorCollection errors)
        {
            // errors is passed by value, so a collection created here for a null argument is never
            // seen by the caller, who gets only the false result.
            errors = errors ?? new LicErrorCollection();
            sSoftwareName = securityAppName;
            // In the default unchecked context, a number above 32767 wraps; for example, 40000
            // becomes -25536.
            nSoftwareId = (short)securityApp;
            nDemoTageMax = demoDays;
            _initialized = true;
            // _valid is cleared before any check, so a failed repeat call does not leave an
            // earlier success in place.
            _valid = false;

            if (man == null)
            {
                errors.Add(ErrLizenzpruefung, "Lizenzprüfung für " + securityAppName + ": kein Mandant.", Source);
                return false;
            }

            string key;
            int lizenzVersion;
            using (var cmd = man.MainDevice.GenericConnection.Connection.CreateCommand())
            {
                // The command runs inside the transaction the company's connection has open, or
                // none if Transaction is null.
                cmd.Transaction = (System.Data.Common.DbTransaction)man.MainDevice.GenericConnection.Transaction;
                // A company's own row sorts before the shared row with Mandant 0 because of ORDER
                // BY Mandant DESC. For example, with rows for companies 3 and 0, the row for 3 is
                // returned.
                cmd.CommandText = "SELECT TOP 1 Lizenznehmer, Lizenzschluessel, GueltigBis, Anzahl, Version FROM abaLizenzen WHERE SoftwareId = @app AND (Mandant = @man OR Mandant = 0) ORDER BY Mandant DESC";
                AddParameter(cmd, "app", securityApp);
                AddParameter(cmd, "man", man.Id);
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read())
                    {
                        errors.Add(ErrLizenzpruefung, string.Format(CultureInfo.CurrentCulture, "Für {0} ({1}) ist keine Lizenz vorhanden.", securityAppName, securityApp), Source);
                        return false;
                    }
                    // Each column may be NULL. In that case licensee and key become null, the
                    // expiry stays empty, and count and version become 0.
                    sLizenznehmer = r.IsDBNull(0) ? null : Convert.ToString(r.GetValue(0), CultureInfo.InvariantCulture);
                    oAdresse.sFirmaName = sLizenznehmer;
                    key = r.IsDBNull(1) ? null : Convert.ToString(r.GetValue(1), CultureInfo.InvariantCulture);
                    dGueltigBis = r.IsDBNull(2) ? (DateTime?)null : Convert.ToDateTime(r.GetValue(2), CultureInfo.InvariantCulture);
                    nLimit = r.IsDBNull(3) ? 0 : Convert.ToInt32(r.GetValue(3), CultureInfo.InvariantCulture);
                    lizenzVersion = r.IsDBNull(4) ? 0 : Convert.ToInt32(r.GetValue(4), CultureInfo.InvariantCulture);
                }
            }

            // The expiry is compared by date only, so a licence valid until today still passes. An
            // empty expiry never expires.
            if (dGueltigBis.HasValue && dGueltigBis.Value.Date < DateTime.Today)
            {
                errors.Add(ErrLizenzpruefung, string.Format(CultureInfo.CurrentCulture, "Die Lizenz für {0} ist am {1:d} abgelaufen.", securityAppName, dGueltigBis.Value), Source);
                return false;
            }

            // Only the major version is checked against the stored Version; minor appears only in
            // the message. With Version NULL (read as 0), any major version above 0 fails.
            if (lizenzVersion < versionMajor)
            {
                errors.Add(ErrLizenzpruefung, string.Format(CultureInfo.CurrentCulture, "Die Lizenz für {0} gilt nicht für Version {1}.{2}.", securityAppName, versionMajor, versionMinor), Source);
                return false;
            }

            // The key is checked only after the row, expiry and version checks passed. Since every
            // check returns at its first failure, one bInit adds at most one message.
            if (!VerifyKey(key))
            {
                errors.Add(ErrLizenzpruefung, string.Format(CultureInfo.CurrentCulture, "Der Lizenzschlüssel für {0} ist ungültig.", securityAppName), Source);
                return false;
            }

            _valid = true;
            return true;
        }

        /// <summary>
        /// A licence key is a signature of the vendor's licence service over the licence data; no
        /// verification key for it is part of this build, so no key verifies.
        /// </summary>
        private static bool VerifyKey(string key) => false;

        /// <summary>
        /// bRead reads no data and reports only what the last bInit decided.
        /// </summary>
        public bool bRead(LicErrorCollection errors)
        {
            if (_valid) return true;
            errors?.Add(ErrLizenzpruefung, _initialized ? "Die Lizenz für " + sSoftwareName + " ist nicht gültig." : "Die Lizenz wurde nicht initialisiert.", Source);
            return false;
        }

        public bool bValidate(ref object addIn, bool silentValidation, ref LicErrorCollection errors)
        {
            // errors is passed by ref, so a null passed in comes back as a new collection holding
            // bRead's message.
            errors = errors ?? new LicErrorCollection();
            return bRead(errors);
        }

        /// <summary>Shows the licence data (the licence dialog).</summary>
        public void Edit()
        {
            // Edit refuses unless the last bInit passed. In the dialog, a missing expiry formats
            // as empty text.
            if (!_valid) throw new InvalidOperationException("Die Lizenz für " + sSoftwareName + " ist nicht gültig.");
            System.Windows.Forms.MessageBox.Show(
                string.Format(CultureInfo.CurrentCulture, "{0}\r\nLizenznehmer: {1}\r\nGültig bis: {2:d}\r\nAnzahl: {3}", sSoftwareName, sLizenznehmer, dGueltigBis, nLimit),
                sSoftwareName);
        }

        /// <summary>
        /// The parameter is created by the command itself, so it belongs to the same provider as
        /// the connection.
        /// </summary>
        private static void AddParameter(IDbCommand cmd, string name, object value)
        {
            var p = cmd.CreateParameter();
            p.ParameterName = name;
            p.Value = value;
            cmd.Parameters.Add(p);
        }
    }

    /// <summary>
    /// bInit fills sFirmaName with the licensee read from the licence row.
    /// </summary>
    public class LicAdresse
    {
        public string sFirmaName { get; set; }
    }
}
