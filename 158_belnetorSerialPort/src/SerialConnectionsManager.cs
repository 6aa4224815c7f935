/*
 * Builds one SerialPortManager per configured serial port and starts or stops them as a group.
 * Build reads the SerialPorts section, creates a manager for each entry and stores it under its
 * port name, and every manager forwards received text to the single callback passed to Build.
 * StartListening then opens the ports in the background, and Stop closes them one after another.
 */
using belnetor.SerialPort.Config;
using NLog;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Reflection;
using System.Threading.Tasks;

namespace belnetor.SerialPort
{
    public class SerialConnectionsManager
    {
        private static readonly Logger _logger = LogManager.GetCurrentClassLogger();

        public Action<string, string> DataRecieved { get; set; }
        public string DatabaseConnectionName { get; set; }

        /// <summary>
        /// Keyed by PortName, so each configured port appears once.
        /// </summary>
        public Dictionary<string, SerialPortManager> Connections { get; set; } = new Dictionary<string, SerialPortManager>();

        public static SerialConnectionsManager Build(Action<string, string> DataRecieved)
        {
            var manager = new SerialConnectionsManager();
            try
            {
                // OpenExeConfiguration with a path reads that path plus ".config", here the config
                // file beside the assembly containing this code, which can differ from the host
                // process's own file.
                var filename = Assembly.GetExecutingAssembly().Location;
                var config = ConfigurationManager.OpenExeConfiguration(filename);

                if (config == null)
                    return manager;

                var section = (SerialPortConnectionsSection)config.GetSection("SerialPorts");

                foreach (SerialPortConnectionElement item in section.SerialPorts)
                {
                    try
                    {
                        // A bad entry, such as a rejected port setting or a PortName already
                        // added, is logged and skipped so the remaining ports still load.
                        manager.Connections.Add(item.PortName, new SerialPortManager(item, DataRecieved, _logger));
                    }
                    catch (Exception exc)
                    {
                        _logger.Error("SerialPort " + item.PortName);
                        _logger.Error(exc);
                    }
                }

                return manager;
            }
            catch(Exception exc)
            {
                _logger.Error(exc);
                throw;
            }
        }

        /// <summary>
        /// Returns without waiting, so ports may not yet be open when this method ends.
        /// </summary>
        public void StartListening()
        {
            foreach (var mgr in Connections.Values)
            {
                try
                {
                    // Open runs in the background; the catch here only sees errors from
                    // scheduling, and an open failure is logged when the background task faults.
                    Task.Run(() => mgr.Open()).ContinueWith(t => _logger.Error(t.Exception), TaskContinuationOptions.OnlyOnFaulted);
                }
                catch (Exception exc)
                {
                    _logger.Error(exc);
                }
            }
        }

        /// <summary>
        /// Each port is closed on its own, so one failing Close does not stop the others from
        /// closing.
        /// </summary>
        public void Stop()
        {
            foreach (var mgr in Connections.Values)
            {
                try
                {
                    mgr.Close();
                }
                catch (Exception exc)
                {
                    _logger.Error(exc);
                }
            }
        }
    }
}
