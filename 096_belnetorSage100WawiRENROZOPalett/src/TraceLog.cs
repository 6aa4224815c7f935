using System;
using System.Reflection;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.GARRITIX;

public static class TraceLog
{
    private static readonly object LockObject = new object();
    private static Renlarex.Core.Logging.ILogger _logger;
    
    private static string GetApplicationTitle()
    {
        // Falls back to "Unknown Title" when the assembly has no title attribute.
        return (Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyTitleAttribute), false) as AssemblyTitleAttribute)?.Title ?? "Unknown Title";
    }
    
    private static string GetAssemblyName()
    {
        return Assembly.GetExecutingAssembly().GetName().Name;
    }
    
    /// <summary>
    /// Logger-Instanz, die aus dem Namen der ausführenden Assembly erzeugt wird.
    /// </summary>
    public static Renlarex.Core.Logging.ILogger Logger
    {
        get
        {
            // Every read takes the lock, so the logger is created only once even when threads
            // first touch it at the same time. Later reads return the cached instance.
            lock (LockObject)
            {
                if (_logger == null)
                {
                    // Der Logger wird nach dem Schema "applicationName.Assembly" erzeugt
                    string strApplicationTitle = GetApplicationTitle();
                    string strAssemblyName = GetAssemblyName();
                    // parse Assemblyname into applicationName and Module
                    string[] parts = strAssemblyName.Split('.');
                    // A name without a dot is passed whole as the application name, with an empty
                    // module.
                    if (parts.Length > 1)
                    {
                        string pApplicationName = parts[0];
                        string moduleName = string.Empty;
                        // The module name is everything after the first dot, so "Foo.Bar.Baz"
                        // gives application "Foo" and module "Bar.Baz". If nothing follows the
                        // dot, the module stays empty.
                        if (strAssemblyName.Length > pApplicationName.Length + 1)
                            moduleName = strAssemblyName.Substring(pApplicationName.Length + 1);
                        _logger = Renlarex.Core.Logging.LogManager.GetLogger(pApplicationName, moduleName);
                    }
                    else
                    {
                        // fallback, only Assemblyname is used
                        _logger = Renlarex.Core.Logging.LogManager.GetLogger(strAssemblyName, "");
                    }
                }

                return _logger;
            }
        }
    }

    /// <summary>
    /// Schreibt eine <see cref="Exception"/> in die Logdatei
    /// </summary>
    /// <param name="ex">Exception</param>
    public static void LogException(Exception ex)
    {
        // The entry is the message, a comma, a line break, another comma, then the stack trace.
        Logger.Error(ex.Message + "," + Environment.NewLine + "," + ex.StackTrace);
    }

    /// <summary>
    /// Schreibt einen Eintrag in die Log-Datei.
    /// Nachricht <paramref name="message" />
    /// </summary>
    public static void LogVerbose(string message)
    {
	    // A null message is logged as an empty string, so the logger never receives null.
	    Logger.Verbose(message ?? "");
    }

    /// <summary>
    /// Schreibt einen Fehlereintrag in die Log-Datei.
    /// Nachricht <paramref name="message" />
    /// </summary>
    public static void LogError(string message)
    {
	    Logger.Error(message ?? "");
    }
}
