/*
 * Async command exchange that the synchronous TCPIPHelper.SendCommand(string) blocks on. It
 * connects with a time limit taken from the TCPIPConnection, writes the ASCII command, waits in
 * 100 ms steps for the first reply bytes and then reads until nothing more is buffered. Failures
 * are not swallowed: a missed connect or a silent device throws TimeoutException.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace belnetor.Waage.Core;

public class TcpIpHelper
{
    private TCPIPConnection _conn;
    public event DataRecievedDelegate? OnDataRecieved;

    public TcpIpHelper(TCPIPConnection connection)
    {
        _conn = connection;
    }

    public void RaiseDataRecieved(DataRecievedEventArgs e)
    {
      OnDataRecieved?.Invoke(this, e);
    }

    public async Task<string> SendCommand(string command)
    {
        using var client = new TcpClient();
        
        try
        {
            var cts = new CancellationTokenSource();
            // Zero or negative Timeout means 10000 ms; the same limit bounds the connect and the
            // wait for the first byte, so the worst case is about twice it.
            int timeout = _conn.Timeout > 0 ? _conn.Timeout : 10000;

            var connectTask = client.ConnectAsync(IPAddress.Parse(_conn.IPAddress), _conn.Port);
            var timeoutTask = Task.Delay(timeout, cts.Token);

            // WhenAny does not throw for a faulted or unfinished task, so Connected decides: a
            // refused connect and a slow one both end in the TimeoutException below.
            await Task.WhenAny(connectTask, timeoutTask);
            if (client.Connected)
            {
                var stream = client.GetStream();
        
                byte[] sendBuffer = Encoding.ASCII.GetBytes(command);
                await stream.WriteAsync(sendBuffer, cts.Token);

                int bufferSize = 1024;
                byte[] buffer = new byte[bufferSize];
                StringBuilder message = new StringBuilder();

                // Wait for data to be available
                var waitWatch = System.Diagnostics.Stopwatch.StartNew();
                while (!stream.DataAvailable)
                {
                    if (waitWatch.ElapsedMilliseconds >= timeout)
                        throw new TimeoutException("Timeout.");
                    await Task.Delay(100);
                }

                // Read all available data
                while (stream.DataAvailable)
                {
                    int bytesRead = await stream.ReadAsync(buffer, cts.Token);
                    message.Append(Encoding.ASCII.GetString(buffer, 0, bytesRead));
                }

                return message.ToString();
            }

            throw new TimeoutException("Timeout.");
        }
        catch (OperationCanceledException)
        {
            throw;
        }
        catch (TimeoutException)
        {
            throw;
        }
        catch (Exception)
        {
            throw;
        }
    }
}
