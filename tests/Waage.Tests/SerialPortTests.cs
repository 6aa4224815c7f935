/*
 * Checks that SerialConnectionsManager.Build creates its ports from the SerialPorts section of the
 * assembly's .config file, and that writing to a port that was never opened returns without
 * throwing. The test puts one port entry into the shipped config for the run and restores the file
 * afterwards.
 */
using System.IO;
using System.IO.Ports;
using belnetor.SerialPort;
using Xunit;

namespace Waage.Tests
{
    // SCALE-14: the serial ports come from the SerialPorts section of belnetor.SerialPort.dll.config.
    // (Opening a port needs a real serial device: Mono's SerialPort refuses a pty, see README.)
    public class SerialPortTests
    {
        [Fact]
        public void Ports_are_built_from_the_dll_config_and_writes_to_a_closed_port_are_dropped()
        {
            // Build reads the .config next to the loaded assembly, so the test edits that same
            // file.
            string config = typeof(SerialConnectionsManager).Assembly.Location + ".config";
            string shipped = File.ReadAllText(config);
            try
            {
                File.WriteAllText(config, shipped.Replace("<SerialPorts>",
                    "<SerialPorts><add PortName=\"/dev/ttyWAAGE0\" BaudRate=\"19200\" Parity=\"Even\" DataBits=\"7\" WaitCommand=\"5\" SendSuffix=\"13\" />"));
                var manager = SerialConnectionsManager.Build((port, text) => { });

                var mgr = manager.Connections["/dev/ttyWAAGE0"];
                Assert.Equal(19200, mgr.SerialPort.BaudRate);
                Assert.Equal(Parity.Even, mgr.SerialPort.Parity);
                Assert.Equal(7, mgr.SerialPort.DataBits);
                Assert.Equal(13, mgr.SendSuffix);
                mgr.Write("4711");
                manager.Stop();
            }
            finally
            {
                // Restoring the text in finally means a failed assertion cannot leave the added
                // port in the config for later tests.
                File.WriteAllText(config, shipped);
            }
        }
    }
}
