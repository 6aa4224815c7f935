/*
 * Creates Office Line mandants by opening an engine session with the connection's credentials and
 * asking it for the mandant number. DisposeMandant tears down such a mandant and its session.
 * MandantsDefined lists the mandant numbers flagged in ELBELORMandanten. Helpers import kernel32
 * to reload a native module.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.InteropServices;

using belnetor.Shared.Data;
using belnetor.Shared.Tools;

using Dapper;

using NLog;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Integration;

public class MandantProvider : IMandantProvider
{
    private static Logger logger = LogManager.GetCurrentClassLogger();

    /// <summary>
    /// Any license mode without its own case, including ThirdParty, maps to the AddOn token.
    /// </summary>
    private ApplicationToken GetApplicationToken(LicenseModeEnum mode) => mode switch
        {
            LicenseModeEnum.ThirdParty => ApplicationToken.AddOn,
            LicenseModeEnum.Wawi => ApplicationToken.Abf,
            LicenseModeEnum.Pelriro => ApplicationToken.Pelriro,
            _ => ApplicationToken.AddOn,
        };

    [DllImport("kernel32", SetLastError = true)]
    private static extern bool FreeLibrary(IntPtr hModule);

    [DllImport("kernel32.dll", SetLastError = true)]
    internal static extern IntPtr LoadLibrary(string libraryName);

    /// <summary>
    /// For every loaded module whose name matches exactly, frees it by base address and loads it
    /// again by name.
    /// </summary>
    public static void UnloadModule(string moduleName)
    {
        System.Diagnostics.Process currentProcess = System.Diagnostics.Process.GetCurrentProcess();
        foreach (System.Diagnostics.ProcessModule module in currentProcess.Modules)
        {
            if (module.ModuleName == moduleName)
            {
                FreeLibrary(module.BaseAddress);
                GC.SuppressFinalize(module);
                GC.Collect();

                LoadLibrary(moduleName);
            }
        }
    }

    public static void DisposeMandant(IDisposable man)
    {
        try
        {
            if (man == null)
                return;
            logger.Info("Disposing Mandant");

            // The parent session is read by reflection before the mandant is disposed, and it is
            // disposed after the mandant. Errors are only logged, so disposal never throws to the
            // caller.
            var session = ReflectionHelper.GetPropertyValue(man, "ParentSession") as IDisposable;

            man.Dispose();

            session?.Dispose();
        }
        catch (Exception e)
        {
            logger.Error("Disposing Mandant Exception: " + e.Message);
        }
    }

    public IDisposable GetMandant(DataConnection connection) => GetMandant(connection, LicenseModeEnum.ThirdParty);

    public IDisposable GetMandant(DataConnection connection, LicenseModeEnum licModus)
    {
        Session session = null;
        try
        {
            // A mandant number of zero or below means no mandant, so null is returned without
            // opening a session.
            if (connection.ManId <= 0)
                return null;

            var token = GetApplicationToken(licModus);

            session = ApplicationEngine.CreateSession(connection.OLDatabase, token, null, new NamePasswordCredential(connection.OLUser, connection.OLPassword));

            // On success the session stays open. DisposeMandant later finds it through
            // ParentSession and disposes it.
            return session.CreateMandant(connection.ManId);
        }
        catch (Exception ex)
        {
            // On failure the half-built session is disposed, then the error is wrapped with the
            // connection name.
            session?.Dispose();
            throw new MandantInstantinateException(ex, connection.Name);
        }
    }

    /// <summary>
    /// Any query error returns a list that ends with 0, after whatever numbers were read before the
    /// error.
    /// </summary>
    public IEnumerable<short> MandantsDefined(DataConnection connection)
    {
        var mands = new List<short>();
        try
        {
            using IDataReader reader =
                connection.GetDbConnection().ExecuteReader("select Distinct Mandant from ELBELORMandanten where Eigenschaft = 1");
            while (reader.Read())
                mands.Add(reader.GetInt16(0));
            return mands;
        }
        catch (Exception)
        {
            mands.Add(0);
            return mands;
        }
    }
}
