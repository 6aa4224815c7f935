/*
 * Small helpers for error logging and for host and terminal-client lookups; each lookup returns
 * null if it throws.
 */
using System;
using System.Net;

using belnetor.Shared;

using Renlarex.OfficeLine.Shared;
using Renlarex.Settings.OfficeLine.ConfigurationService;

namespace belnetor.Sage100.Integration;

public static class Tools
{
    /// <summary>
    /// Adds error 25020 with the exception message, and includes the stack trace only in debug
    /// mode. A null list is replaced locally, so that entry is lost.
    /// </summary>
    public static void LogError(Exception ex, ApplicationStateInfo errors)
    {
        errors ??= new ApplicationStateInfo();

        if (IsDebugMode())
            errors.AppendError(25020, "Message: " + ex.Message + " | StackTrace " + ex.StackTrace);
        else
            errors.AppendError(25020, "Message: " + ex.Message);
    }

    public static bool IsDebugMode() => CommonSettings.IsDebugMode;

    public static bool IsDebugDll() => CommonSettings.IsDebugDll;

    public static string GetTSClientName()
    {
        try
        {
            var server = new ServerData();
            return server.ClientComputerName();
        }
        catch (Exception) { }

        return null;
    }

    public static string GetTSClientIPAdresse()
    {
        try
        {
            var server = new ServerData();
            return server.ClientComputerIpAdresse();
        }
        catch (Exception) { }

        return null;
    }

    public static string GetHostName()
    {
        try
        {
            return Dns.GetHostName();
        }
        catch (Exception) { }

        return null;
    }
}
