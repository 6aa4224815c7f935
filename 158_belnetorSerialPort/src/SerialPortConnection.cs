/*
 * Plain holder for one serial port's line settings and a destination connection name, with no
 * behavior of its own.
 */
using System.IO.Ports;

namespace belnetor.SerialPort
{
    public class SerialPortConnection
    {
        public string PortName { get; set; }
        public int BaudRate { get; set; }
        public Parity Parity { get; set; }
        public int DataBits { get; set; }
        public StopBits StopBits { get; set; }
        public Handshake Handshake { get; set; }
        public string DestinationDBConnection { get; set; }
    }
}
