using System.Data;
using System.Linq;
using Dapper;
using Renlarex.Core.Tools;

namespace belnetor.GeplanteAufgaben.Shared
{
    /// <summary>
    /// Reads the mail server settings from abaSysConfig of the global database
    /// (Tree 'Email', Token 'Smtp', one row per property: Host, Port, User, Password, EnableSsl).
    /// </summary>
    public static class SmtpConfigData
    {
        /// <summary>
        /// Returns null when no Host is set.
        /// </summary>
        public static SmtpConfigItem Get(IDbConnection conn)
        {
            var values = conn.Query<PropVal>("select Property, Value from abaSysConfig where Tree = @Tree and Token = @Token",
                                             new { Tree = "Email", Token = "Smtp" })
                             .ToDictionary(p => p.Property, p => p.Value);

            if (!values.TryGetValue("Host", out var host) || string.IsNullOrWhiteSpace(host))
                return null;

            values.TryGetValue("Port", out var port);
            values.TryGetValue("User", out var user);
            values.TryGetValue("Password", out var password);
            values.TryGetValue("EnableSsl", out var enableSsl);

            return new SmtpConfigItem
            {
                Host = host,
                Port = string.IsNullOrWhiteSpace(port) ? 25 : ConversionHelper.ToInt32(port),
                User = user,
                Password = password,
                EnableSsl = ConversionHelper.ToBoolean(enableSsl)
            };
        }

        private class PropVal
        {
            public string Property { get; set; }
            public string Value { get; set; }
        }
    }
}
