/*
 * Sends ASCII commands to a scale over short-lived TCP connections and returns its text answer.
 * Each call opens a new TcpClient to the address and port of the TCPIPConnection given at
 * construction, writes the command, collects what the device sends back and closes the socket. The
 * string overload blocks on the async TcpIpHelper, while the byte overload polls with pauses and
 * turns every failure into an empty string. SendCommandWithNotification goes through the private
 * synchronous variant.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace belnetor.Waage.Core;

public class TCPIPHelper
{
    private TCPIPConnection _conn;
    public event DataRecievedDelegate? OnDataRecieved;

    public TCPIPHelper(TCPIPConnection connection)
    {
        _conn = connection;
    }

    public void RaiseDataRecieved(DataRecievedEventArgs e)
    {
      OnDataRecieved?.Invoke(this, e);
    }

    /// <summary>
    /// The answer is dropped; exceptions other than thread-abort and COM ones still reach the
    /// caller.
    /// </summary>
    public void SendCommandWithNotification(string command)
    {
        sendCommand(command, true);
    }

    public string SendCommand(string command)
    {
        // Blocks the caller on the async helper, which applies the connect timeout and rethrows
        // failures instead of swallowing them; it runs on the thread pool, so a UI caller does not wait on itself.
        return System.Threading.Tasks.Task.Run(() => new TcpIpHelper(_conn).SendCommand(command)).GetAwaiter().GetResult();
    }

    /// <summary>
    /// Synchronous exchange that drains waiting bytes, writes the command and returns the first
    /// reply chunk.
    /// </summary>
    private string sendCommand(string command, bool continious)
    {
        try
        {
            var returnData = "";
            using (var client = new TcpClient())
            {
                // IPAddress.Parse accepts only a literal address, so a host name in the connection
                // string throws FormatException before any connect.
                client.Connect(IPAddress.Parse(_conn.IPAddress), _conn.Port);
                using (var stream = client.GetStream())
                {
                    // Read existing data if available
                    int bytes = 0;
                    byte[] bytearray = new byte[1024];
                    // Clears bytes left from an earlier exchange, at most 1024, so they are not
                    // taken as this command's answer.
                    if (stream.DataAvailable)
                        bytes = stream.Read(bytearray, 0, 1024);

                    ASCIIEncoding encoding = new ASCIIEncoding();
                    Byte[] cmdToSend = encoding.GetBytes(command);
                    stream.Write(cmdToSend, 0, cmdToSend.Length);

                    bytearray = new byte[1024];
                    bytes = 0;
                    // Polls every 100 ms until the connection's Timeout (10000 ms when that is zero
                    // or negative) and then throws, as SendCommand(string) does.
                    int timeout = _conn.Timeout > 0 ? _conn.Timeout : 10000;
                    var waitWatch = System.Diagnostics.Stopwatch.StartNew();
                    while (!stream.DataAvailable)
                    {
                        if (waitWatch.ElapsedMilliseconds >= timeout)
                            throw new TimeoutException("Timeout.");
                        Thread.Sleep(100);
                        if (stream.DataAvailable)
                            bytes = stream.Read(bytearray, 0, 1024);
                        // Returns only the first read; bytes arriving after it stay buffered for
                        // the next exchange, whose initial drain clears them.
                        if (bytes != 0)
                        {
                            returnData = Encoding.ASCII.GetString(bytearray, 0, bytes);
                            DataRecievedEventArgs e = new DataRecievedEventArgs(returnData);
                            return returnData;
                        }
                    };
                    stream.Close();
                }
                client.Client.Close();
                client.Close();
            }
            return string.Empty;
        }
        catch (ThreadAbortException)
        {
            // A thread abort or COM failure yields an empty string; every other exception,
            // TimeoutException included, is rethrown to the caller.
            return string.Empty;
        }
        catch (COMException)
        {
            return string.Empty;
        }
        catch
        {
            throw;
        }
    }

    /// <summary>
    /// Sends raw bytes and gathers the whole answer: it waits 500 ms if nothing has arrived yet,
    /// then reads 1024-byte chunks, pausing 500 ms whenever the buffer runs dry, until a pause
    /// passes with no new data.
    /// </summary>
    public string SendCommand(byte[] command)
    {
        try
        {
            // Accumulates every chunk so the answer can span more than one read.
            MemoryStream bytearray_complete = new MemoryStream();
            using (var client = new TcpClient())
            {
                client.Connect(IPAddress.Parse(_conn.IPAddress), _conn.Port);
                using (var stream = client.GetStream())
                {
                    stream.Write(command, 0, command.Length);

                    // Wait 500ms if zero bytes are in the input buffer
                    byte[] bytearray = new byte[1024];
                    int bytes = 0;
                    if (!stream.DataAvailable) Thread.Sleep(500);

                    // Read all data currently available
                    do
                    {
                        if (stream.DataAvailable)
                            bytes = stream.Read(bytearray, 0, 1024);
                        bytearray_complete.Write(bytearray, 0, bytes);
                        if (!stream.DataAvailable) Thread.Sleep(500);
                    } while (stream.DataAvailable);
                    stream.Close();
                }
                client.Client.Close();
                client.Close();
            }
            // Decoded as ASCII, so bytes above 127 come back as question marks.
            return Encoding.ASCII.GetString(bytearray_complete.ToArray());
        }
        catch (ThreadAbortException)
        {
            return string.Empty;
        }
        catch (COMException)
        {
            return string.Empty;
        }
        catch
        {
            // Every failure, including a refused connection or an unparsable address, returns an
            // empty string, the same value as a silent device.
            return string.Empty;
        }
    }
}
