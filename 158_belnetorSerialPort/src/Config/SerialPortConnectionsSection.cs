/*
 * Configuration section whose unnamed default collection holds the serial port entries, placed
 * directly inside the section element.
 */
using System.Configuration;

namespace belnetor.SerialPort.Config
{
    public class SerialPortConnectionsSection : ConfigurationSection
    {
        [ConfigurationProperty("", IsDefaultCollection = true)]
        public SerialPortElementCollection SerialPorts
        {
            get { return (SerialPortElementCollection)base[""]; }
        }
    }
}
