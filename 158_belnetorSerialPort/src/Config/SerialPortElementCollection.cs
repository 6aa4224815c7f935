/*
 * Defines one serial port entry read from configuration and the keyed collection that holds those
 * entries. Each element maps attributes to typed properties through the base property indexer, and
 * the collection keys elements by PortName, so lookups by string find the entry for that port. The
 * collection's indexers replace an existing entry in place rather than adding a second one.
 */
using System.Configuration;
using System.IO.Ports;

namespace belnetor.SerialPort.Config
{
    public class SerialPortConnectionElement : ConfigurationElement
    {
        //<add PortName="COM12" BaudRate="9600" Parity="ODD" DataBits="7" StopBits="One" Handshake="None"/>

        [ConfigurationProperty("PortName", DefaultValue = "", IsKey = true, IsRequired = true)]
        public string PortName
        {
            get { return (string)this["PortName"]; }
            set { this["PortName"] = value; }
        }

        /// <summary>
        /// Required, so an entry without BaudRate fails to load; the default of 0 is not a usable
        /// rate.
        /// </summary>
        [ConfigurationProperty("BaudRate", DefaultValue = 0, IsKey = false, IsRequired = true)]
        public int BaudRate
        {
            get { return (int)this["BaudRate"]; }
            set { this["BaudRate"] = value; }
        }

        /// <summary>
        /// The attribute text is converted to the System.IO.Ports.Parity enum; the Parity value
        /// must name one of its members.
        /// </summary>
        [ConfigurationProperty("Parity", DefaultValue = Parity.None, IsKey = false, IsRequired = true)]
        public Parity Parity
        {
            get { return (Parity)this["Parity"]; }
            set { this["Parity"] = value; }
        }

        /// <summary>
        /// When the attribute is omitted, DataBits is 5.
        /// </summary>
        [ConfigurationProperty("DataBits", DefaultValue = 5, IsKey = false, IsRequired = false)]
        public int DataBits
        {
            get { return (int)this["DataBits"]; }
            set { this["DataBits"] = value; }
        }

        [ConfigurationProperty("StopBits", DefaultValue = StopBits.One, IsKey = false, IsRequired = false)]
        public StopBits StopBits
        {
            get { return (StopBits)this["StopBits"]; }
            set { this["StopBits"] = value; }
        }

        [ConfigurationProperty("Handshake", DefaultValue = Handshake.None, IsKey = false, IsRequired = false)]
        public Handshake Handshake
        {
            get { return (Handshake)this["Handshake"]; }
            set { this["Handshake"] = value; }
        }

        [ConfigurationProperty("DestinationDBConnection", DefaultValue = "", IsKey = false, IsRequired = false)]
        public string DestinationDBConnection
        {
            get { return (string)this["DestinationDBConnection"]; }
            set { this["DestinationDBConnection"] = value; }
        }

        [ConfigurationProperty("WaitCommand", DefaultValue = 0, IsKey = false, IsRequired = false)]
        public int WaitCommand
        {
            get { return (int)this["WaitCommand"]; }
            set { this["WaitCommand"] = value; }
        }

        [ConfigurationProperty("SendPraefix", DefaultValue = 0, IsKey = false, IsRequired = false)]
        public int SendPraefix
        {
            get { return (int)this["SendPraefix"]; }
            set { this["SendPraefix"] = value; }
        }

        [ConfigurationProperty("SendSuffix", DefaultValue = 0, IsKey = false, IsRequired = false)]
        public int SendSuffix
        {
            get { return (int)this["SendSuffix"]; }
            set { this["SendSuffix"] = value; }
        }

        [ConfigurationProperty("HostAssemblyName", DefaultValue = "", IsKey = false, IsRequired = false)]
        public string HostAssemblyName
        {
            get { return (string)this["HostAssemblyName"]; }
            set { this["HostAssemblyName"] = value; }
        }
    }

    /// <summary>
    /// PortName is the key, so the collection holds at most one entry per port name.
    /// </summary>
    public class SerialPortElementCollection : ConfigurationElementCollection
    {
        public SerialPortConnectionElement this[int index]
        {
            get { return (SerialPortConnectionElement)BaseGet(index); }
            // Replaces the element at this position: any existing one is removed first, then the
            // new one is inserted at the same index, so the count stays the same.
            set
            {
                if (BaseGet(index) != null)
                    BaseRemoveAt(index);
                BaseAdd(index, value);
            }
        }

        /// <summary>
        /// Hides the inherited property-name indexer; here the string is a PortName key.
        /// </summary>
        public new SerialPortConnectionElement this[string key]
        {
            get { return (SerialPortConnectionElement)BaseGet(key); }
            set
            {
                // An existing element with this key is removed by its index, and the new one is
                // then appended at the end, so replacing an entry moves it to the last position.
                if (BaseGet(key) != null)
                    BaseRemoveAt(BaseIndexOf(BaseGet(key)));
                BaseAdd(value);
            }
        }

        /// <summary>
        /// Called by the configuration system for each add element it parses.
        /// </summary>
        protected override ConfigurationElement CreateNewElement()
        {
            return new SerialPortConnectionElement();
        }

        /// <summary>
        /// The key returned here is what the string indexer and duplicate detection compare
        /// against.
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((SerialPortConnectionElement)element).PortName;
        }

        /// <summary>
        /// Empties the collection without touching any open ports.
        /// </summary>
        public void Clear()
        {
            BaseClear();
        }
    }
}
