/*
 * Keeps the USER_LastClientName column of USysSecurityUser in step with the value from
 * Tools.GetTSClientName, through the Mandant's MainDevice. SaveClientName writes the live value
 * for the Benutzer. GetClientName reads the stored value back and falls back to the live one when
 * the stored one is blank.
 */
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Integration.Data
{
    public static class BenutzerExtensions
    {
        public static void SaveClientName(this Benutzer benutzer, Mandant man)
        {
            var tsClientName = Tools.GetTSClientName();
            // Nothing is written when no client name is available, so a name stored earlier is
            // kept rather than blanked.
            if (string.IsNullOrWhiteSpace(tsClientName)) return;

            try
            {
                const string sql = @"update USysSecurityUser set USER_LastClientName = @clientName where UserName = @benutzerName";
                GenericDeviceDapper.Execute(man.MainDevice, sql, new { clientName = tsClientName, benutzerName = benutzer.Name });
            }
            catch (System.Exception ex)
            {
                // Failures are only logged, so callers never get an exception from saving.
                TraceLog.LogException(ex);
            }
        }

        public static string GetClientName(this Benutzer benutzer, Mandant man)
        {
            try
            {
                const string sql = @"select USER_LastClientName from USysSecurityUser where UserName = @benutzerName";
                var result = GenericDeviceDapper.QueryFirstOrDefault<string>(man.MainDevice, sql, new { benutzerName = benutzer.Name });

                // A blank stored value is replaced by the live client name, which may itself be
                // null or blank.
                if (string.IsNullOrWhiteSpace(result))
                    result = Tools.GetTSClientName();

                return result;
            }
            catch (System.Exception ex)
            {
                TraceLog.LogException(ex);
            }
            // This null is reached only after an exception has been logged.
            return null;
        }
    }
}
