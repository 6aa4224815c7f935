/*
 * Turns codes received on serial connections into label printing, wired up as a container
 * bootstrap. Build creates the connection manager with OnData as its receive callback, registers
 * it, sets up the Mandant cache and starts listening. Each received text is cleaned and split into
 * codes, which are kept in the connection's Commands map with a done flag. Once per receive, the
 * data connection and Mandant are resolved, and each pending code goes through
 * EtikettierungManager and EtikettierungHelper.PrintVersandeinheit. A reply padded to nine
 * characters is written back for each code, and a wait reply may be written when data arrives; the
 * manager and cache are static and shared by all connections.
 */
using Autofac;
using belnetor.RENROZO;
using belnetor.SerialPort;
using belnetor.Sage100.Wawi.RENROZO.Etikettierung;
using belnetor.Sage100.Integration;
using NLog;
using Renlarex.OfficeLine.Shared;
using System;
using System.Linq;
using belnetor.App.Server.Extensions;
using System.IO.Ports;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System.Reflection;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.Host
{
    public class Bootstrapper : IBootstrapper
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Set in Build and read by OnData to look up the connection by name, so it must exist
        /// before listening starts.
        /// </summary>
        private static SerialConnectionsManager _mgr;
        private static MandantCache _manCache = null;
        /// <summary>
        /// Width every reply is padded to with PadRight; a reply longer than this is sent
        /// unchanged.
        /// </summary>
        private const int CommResponseLength = 9;
        /// <summary>
        /// Tokens equal to these markers are dropped when the input is split and never become
        /// codes.
        /// </summary>
        private const string CommTrennzeichen_Z = "Z";
        private const string CommTrennzeichen_ZZ = "ZZ";

        public void Build(ContainerBuilder builder)
        {
            _mgr = SerialConnectionsManager.Build(OnData);

            builder.RegisterInstance(_mgr);

            _manCache = new MandantCache();

            // Listening starts last because OnData reads _mgr and _manCache, which must already be
            // set.
            _mgr.StartListening();
        }

        #region Communication
        private static void OnData(string name, string data)
        {
            logger.Info("Connection " + name + " OnData: (" + (!string.IsNullOrWhiteSpace(data) ? data : "No Data found") + ")");

            var serialPortManager = _mgr.Connections[name];
            // Only connections configured for this host assembly are handled, with the names
            // compared case-insensitively; any other connection is ignored without a reply.
            if ((serialPortManager == null) || (serialPortManager.HostAssemblyName.ToLower() != Assembly.GetExecutingAssembly().GetName().Name.ToLower())) return;

            try
            {
                AddDataToCommand(serialPortManager, data);

                if (!serialPortManager.Commands.Any())
                {
                    logger.Info("Connection " + name + " OnData: No Data");
                    return;
                }


                // Both are resolved once per receive for all codes; if either lookup throws, the
                // outer catch logs it and no code is processed or acknowledged.
                var conn = GetDataConnection(serialPortManager);
                var man = GetMandant(serialPortManager, conn);

                // The keys are copied with ToList because the loop writes values into Commands
                // while iterating over it.
                foreach (var commandKey in serialPortManager.Commands.Keys.ToList())
                {
                    try
                    {
                        // The continue still runs the finally block, so codes already done are
                        // acknowledged again on each receive. A failed code is acknowledged too,
                        // but its flag stays false and it is retried on the next receive unless a
                        // new input clears it.
                        if (serialPortManager.Commands[commandKey]) continue;

                        logger.Info("CreateVersandeinheit: " + commandKey);
                        CreateVersandeinheit(man, commandKey);
                        serialPortManager.Commands[commandKey] = true;
                    }
                    catch (Exception ex1)
                    {
                        logger.Error(ex1.Message);
                    }
                    finally
                    {
                        logger.Info("SendCommandOkay: " + commandKey);
                        SendCommandOkay(serialPortManager, commandKey);
                    }
                }
            }
            catch (Exception ex)
            {
                logger.Error(ex.Message);
            }
        }

        private static void CreateVersandeinheit(Mandant mandant, string comPortInput)
        {
            try
            {
                var etiketierung = new EtikettierungManager(mandant, comPortInput, EtikettierungBereich.Drucker);
                etiketierung.CreateVersandeinheit();

                // Both lists apply the same filter to the same items, so position i in the label
                // list matches print config i; items with Versandeinheit 0 are left out of both.
                var versandeinheiten = etiketierung.EtikettierungItems
                    .Where(e => e.Versandeinheit != 0)
                    .Select(e => string.Format("{0}:{1}", e.Versandeinheit, e.Belegjahr))
                    .ToList();

                var configs = etiketierung.EtikettierungItems
                    .Where(e => e.Versandeinheit != 0)
                    .Select(e => new DruckConfig() { Printer = e.Printer, Quantity = e.AnzahlEtiketten })
                    .ToList();

                EtikettierungHelper.PrintVersandeinheit(mandant, versandeinheiten, configs);
            }
            catch (Exception ex)
            {
                logger.Error(ex.Message);
                // Rethrown so the per-code catch in OnData logs it and leaves that code's flag
                // false.
                throw;
            }
        }

        #endregion

        #region Private Methods
        private static DataConnection GetDataConnection(SerialPortManager serialPortManager)
        {
            var conn = ConnectionsManager.Instance.GetDataConnection(serialPortManager.DestinationDBConnection);
            if (conn == null)
                throw new OfficeLineException(25020, string.Format("Datenbankverbindung {0} nicht konfiguriert", serialPortManager.DestinationDBConnection));
            return conn;
        }

        private static Mandant GetMandant(SerialPortManager serialPortManager, DataConnection dataConnection)
        {
            var man = _manCache.Get(dataConnection, serialPortManager.DestinationDBConnection, true) as Mandant;
            if (man == null) throw new OfficeLineException(25020, string.Format("Mandant für {0} kann nicht erzeugt werden.", serialPortManager.DestinationDBConnection));
            return man;
        }

        private static void AddDataToCommand(SerialPortManager serialPortManager, string data)
        {
            if (string.IsNullOrWhiteSpace(data)) return;

            // Example: "A1;B2;Z\r\n" becomes "A1;B2;Z"; splitting on ';' yields A1 and B2, which
            // are stored uppercase with false, and Z is dropped. Without a semicolon, the text is
            // split on spaces.
            var _data = data.Replace("\0", "").Replace("\r", "").Replace("\n", "").Trim();
            var separator = _data.Contains(";") ? ';' : ' ';

            // The wait reply echoes the whole cleaned input rather than single codes, and it is
            // sent before any code is stored.
            if (serialPortManager.WaitCommand != SendSuffixOptions.None)
                SendCommandWait(serialPortManager, _data);

            var cleared = false;
            foreach (var splitData in _data.Split(separator))
            {
                if (string.IsNullOrWhiteSpace(splitData)) continue;
                if (splitData.ToUpper() == CommTrennzeichen_Z.ToUpper() || splitData.ToUpper() == CommTrennzeichen_ZZ) continue;
                if (serialPortManager.Commands.ContainsKey(splitData.ToUpper())) continue;

                // The first new code of an input clears every stored code before it is added, so
                // Commands holds at most the codes of the latest input. A code already present is
                // skipped, so a repeated scan neither restarts nor reprints it.
                if (!cleared && serialPortManager.Commands.Any())
                    serialPortManager.Commands.Clear();
                cleared = true;

                serialPortManager.Commands.Add(splitData.ToUpper(), false);
            }
        }


        private static void SendCommandOkay(SerialPortManager serialPortManager, string data)
        {
            // Example: code A1 with a suffix option set gives "A1_OK", padded to "A1_OK    " (nine
            // characters); without the option, the reply is "A1" plus seven spaces.
            string sendCommand = (data + (serialPortManager.SendSuffix != SendSuffixOptions.None ? "_OK" : "")).PadRight(CommResponseLength);
            SendCommand(serialPortManager, sendCommand, true);
        }
        private static void SendCommandWait(SerialPortManager serialPortManager, string data)
        {
            string sendCommand = (data + (serialPortManager.SendSuffix != SendSuffixOptions.None ? "_WAIT" : "")).PadRight(CommResponseLength);
            SendCommand(serialPortManager, sendCommand, true);
        }

        /// <summary>
        /// writeLine selects WriteLine over Write, and both callers pass true. Write errors are
        /// dropped, so a failed reply does not stop processing.
        /// </summary>
        private static void SendCommand(SerialPortManager serialPortManager, string command, bool writeLine)
        {
            try
            {
                if (writeLine)
                    serialPortManager.WriteLine(command);
                else
                    serialPortManager.Write(command);
            }
            catch (Exception)
            {
                // Nichts machen
            }
        }
        #endregion
    }
}
