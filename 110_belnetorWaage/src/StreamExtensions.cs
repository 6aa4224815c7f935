using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace belnetor.Waage.Core;

/// <summary>
/// The whole-buffer WriteAsync/ReadAsync forms that TcpIpHelper calls, which netstandard2.0's
/// Stream lacks.
/// </summary>
internal static class StreamExtensions
{
    public static Task WriteAsync(this Stream stream, byte[] buffer, CancellationToken token)
    {
        return stream.WriteAsync(buffer, 0, buffer.Length, token);
    }

    public static Task<int> ReadAsync(this Stream stream, byte[] buffer, CancellationToken token)
    {
        return stream.ReadAsync(buffer, 0, buffer.Length, token);
    }
}
