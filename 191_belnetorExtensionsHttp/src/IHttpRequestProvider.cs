using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace belnetor.Extensions.Http
{
    /// <summary>
    /// JSON calls against the MdeNext server. A call that is not silent raises ApiCallStared
    /// before and ApiCallEnded after the request (the app shows its busy popup in between).
    /// </summary>
    public interface IHttpRequestProvider
    {
        Action ApiCallStared { get; set; }
        Action ApiCallEnded { get; set; }

        /// <summary>Culture sent as Accept-Language with every request.</summary>
        void SetCulture(CultureInfo culture);

        Task<T> GetAsync<T>(string url, string token = "", bool silent = false);
        Task<string> GetStringAsync(string url);
        Task PostAsync(string url, object data);
        Task<T> PostAsync<T>(string url, object data, bool silent = false);

        /// <summary>
        /// POSTs request as JSON (the server's download routes are POST) and copies the reply into
        /// destination. Progress reports the copied fraction (0..1) when the length is known.
        /// </summary>
        Task DownloadAsync(string url, object request, Stream destination, IProgress<float> progress, CancellationToken cancellationToken = default);

        /// <summary>
        /// POSTs request and reads the reply as JSON objects written one after the other,
        /// yielding each as it arrives.
        /// </summary>
        IEnumerable<T> GetStreamedItems<T>(string url, object request);
    }
}
