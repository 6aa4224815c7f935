/*
 * Wraps one serial port configured from a settings entry and relays its incoming text to a
 * callback. The constructor copies the line settings onto a new SerialPort; Open opens the port
 * and attaches the receive handler, and Close closes it and detaches that handler. The handler
 * reads whatever text is buffered and passes the port name and that text to the callback. Write
 * and WriteLine send only while the port is open, so anything written before Open or after Close
 * is silently dropped.
 */
using NLog;
using System;
using System.Collections.Generic;
using System.IO.Ports;

namespace belnetor.SerialPort
{
    public class SerialPortManager
    {
        private readonly Action<string, string> _onRecieved;
        /// <summary>
        /// The constructor overwrites this with the logger it is given, so messages go to the
        /// caller's logger.
        /// </summary>
        private readonly Logger _logger = NLog.LogManager.GetCurrentClassLogger();

        public Dictionary<string, bool> Commands { get; } = new Dictionary<string, bool>();

        public System.IO.Ports.SerialPort SerialPort { get; set; }
        public string HostAssemblyName { get; set; }
        public string DestinationDBConnection { get; set; }
        public int WaitCommand { get; set; }
        public int SendPraefix { get; set; }
        public int SendSuffix { get; set; }

        public SerialPortManager(Config.SerialPortConnectionElement connection, Action<string, string> onRecieved, Logger logger)
        {
            if (connection == null)
                throw new ArgumentNullException("connection");

            _logger = logger;
            // SerialPort rejects out-of-range values, for example a BaudRate of 0, by throwing
            // from the property setter; the exception leaves the constructor and no manager is
            // created.
            SerialPort = new System.IO.Ports.SerialPort
            {
                PortName = connection.PortName,
                BaudRate = connection.BaudRate,
                Parity = connection.Parity,
                DataBits = connection.DataBits,
                StopBits = connection.StopBits,
                Handshake = connection.Handshake,
                ReadTimeout = 500,
                WriteTimeout = 500,
                DtrEnable = true,
                RtsEnable = true
            };

            _onRecieved = onRecieved;
            DestinationDBConnection = connection.DestinationDBConnection;
            WaitCommand = connection.WaitCommand;
            SendPraefix = connection.SendPraefix;
            SendSuffix = connection.SendSuffix;
            HostAssemblyName = connection.HostAssemblyName;
        }

        /// <summary>
        /// DataReceived is raised on a secondary thread, so the callback runs off the caller's
        /// thread.
        /// </summary>
        private void SerialPort_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            _logger.Info("SerialPort " + SerialPort.PortName + ": DataReceived");
            // ReadExisting returns only what has arrived so far, so one message can reach the
            // callback split across several events.
            string indata = SerialPort.ReadExisting();

            _onRecieved?.Invoke(SerialPort.PortName, indata);
        }

        public void Open()
        {
            // An already open port is left as is, which also keeps the handler from being attached
            // a second time.
            if (SerialPort.IsOpen)
            {
                _logger.Info("SerialPort " + SerialPort.PortName + ": Port already opened");
            }
            else
            {
                _logger.Info("SerialPort " + SerialPort.PortName + ": Open Port");
                SerialPort.Open();
                // Attached only after a successful Open; if Open throws, for example because the
                // port is in use, no handler is added.
                SerialPort.DataReceived += SerialPort_DataReceived;
            }
        }

        public void Close()
        {
            if (SerialPort == null)
                return;

            _logger.Info("SerialPort " + SerialPort.PortName + ": Close Port");
            if (SerialPort.IsOpen)
                SerialPort.Close();

            // Detached even when the port was not open; removing a handler that is not attached
            // has no effect.
            SerialPort.DataReceived -= SerialPort_DataReceived;
        }

        public void Write(string value)
        {
            // Whitespace-only text such as " " or "\r\n" is dropped as well as null and empty.
            if (string.IsNullOrWhiteSpace(value))
                return;

            if (!SerialPort.IsOpen)
                return;

            _logger.Info("SerialPort " + SerialPort.PortName + ": Write Data " + value);
            SerialPort.Write(value);
        }

        public void WriteLine(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return;

            if (!SerialPort.IsOpen)
                return;

            _logger.Info("SerialPort " + SerialPort.PortName + ": WriteLine Data " + value);
            // SerialPort.WriteLine appends the port's NewLine string, which is "\n" unless
            // changed.
            SerialPort.WriteLine(value);
        }

        public override string ToString()
        {
            // Falls back to the type name when no port has been set.
            if (SerialPort == null)
                return base.ToString();

            return string.Format("Portname: {0}, HostAssemblyName: {1}, DestinationDBConnection: {2}, SendPraefix: {3}, SendSuffix: {4}",
                SerialPort.PortName, HostAssemblyName, DestinationDBConnection, SendPraefix, SendSuffix) +
            string.Format(", BaudRate: {0}, Parity: {1}, DataBits: {2}, StopBits: {3}",
                SerialPort.BaudRate, SerialPort.Parity, SerialPort.DataBits, SerialPort.StopBits);
        }
    }
}
