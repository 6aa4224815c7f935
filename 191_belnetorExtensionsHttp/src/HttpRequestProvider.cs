/*
 * Sends JSON requests through clients from an IHttpClientFactory and reads the replies. Each call
 * builds a client (bearer token, Accept-Language) in CreateClient and a message (POST body as
 * JSON) in CreateMessage. Send turns connection failures into NoConnectionException, EnsureSuccess
 * turns a failure status into ApiException, and OpenContent unpacks gzip bodies. SendAsync wraps
 * these steps for the calls that return the body and raises ApiCallStared and ApiCallEnded.
 * DownloadAsync copies the reply into a stream with progress, and GetStreamedItems yields JSON
 * objects while the reply is read. The culture from SetCulture applies to every request created
 * afterwards.
 */
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace belnetor.Extensions.Http
{
    public class HttpRequestProvider : IHttpRequestProvider
    {
        private readonly ILogger _logger;
        private readonly IHttpClientFactory _httpClientFactory;
        /// <summary>
        /// _culture stays null until SetCulture is called, and no Accept-Language header is sent
        /// while it is null.
        /// </summary>
        private CultureInfo _culture;

        public HttpRequestProvider(ILogger logger, IHttpClientFactory httpClientFactory)
        {
            _logger = logger;
            _httpClientFactory = httpClientFactory;
        }

        /// <summary>
        /// Only SendAsync raises these two callbacks, so DownloadAsync and GetStreamedItems never
        /// do.
        /// </summary>
        public Action ApiCallStared { get; set; }
        public Action ApiCallEnded { get; set; }

        public void SetCulture(CultureInfo culture)
        {
            _culture = culture;
        }

        public async Task<T> GetAsync<T>(string url, string token = "", bool silent = false)
        {
            var content = await SendAsync(HttpMethod.Get, url, null, token, silent).ConfigureAwait(false);
            return Deserialize<T>(content);
        }

        public Task<string> GetStringAsync(string url)
        {
            return SendAsync(HttpMethod.Get, url, null, "", false);
        }

        /// <summary>
        /// The reply body is read and dropped; only a failure status or a connection error reaches
        /// the caller.
        /// </summary>
        public Task PostAsync(string url, object data)
        {
            return SendAsync(HttpMethod.Post, url, data, "", false);
        }

        public async Task<T> PostAsync<T>(string url, object data, bool silent = false)
        {
            var content = await SendAsync(HttpMethod.Post, url, data, "", silent).ConfigureAwait(false);
            return Deserialize<T>(content);
        }

        public async Task DownloadAsync(string url, object request, Stream destination, IProgress<float> progress, CancellationToken cancellationToken = default)
        {
            // ResponseHeadersRead lets the body be copied into destination as it arrives instead
            // of being buffered first. The response stays open until the copy ends.
            using (var client = CreateClient(""))
            using (var message = CreateMessage(HttpMethod.Post, url, request))
            using (var response = await Send(client, message, HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(false))
            {
                await EnsureSuccess(response).ConfigureAwait(false);
                // Content-Length counts the bytes as sent. For a gzip reply that is the compressed
                // size, while total counts unpacked bytes.
                var length = response.Content.Headers.ContentLength;
                using (var source = await OpenContent(response).ConfigureAwait(false))
                {
                    var buffer = new byte[81920];
                    long total = 0;
                    int read;
                    while ((read = await source.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(false)) > 0)
                    {
                        await destination.WriteAsync(buffer, 0, read, cancellationToken).ConfigureAwait(false);
                        total += read;
                        // A missing length (null) compares false, so no fraction is reported. A
                        // gzip reply reports no fraction either, because its two counts do not
                        // match. Example: for a plain 400000-byte body, progress after the first
                        // 81920 bytes is 0.2048.
                        if (length > 0 && !IsGzip(response))
                            progress?.Report((float)total / length.Value);
                    }
                    // A finished copy always ends with 1, even when no fraction could be computed.
                    progress?.Report(1f);
                }
            }
        }

        /// <summary>
        /// Being an iterator, this method sends nothing until enumeration starts. The response
        /// stays open until enumeration ends or the enumerator is disposed, and each asynchronous
        /// step blocks the calling thread.
        /// </summary>
        public IEnumerable<T> GetStreamedItems<T>(string url, object request)
        {
            using (var client = CreateClient(""))
            using (var message = CreateMessage(HttpMethod.Post, url, request))
            using (var response = Send(client, message, HttpCompletionOption.ResponseHeadersRead, CancellationToken.None).GetAwaiter().GetResult())
            {
                EnsureSuccess(response).GetAwaiter().GetResult();
                using (var stream = OpenContent(response).GetAwaiter().GetResult())
                using (var reader = new JsonTextReader(new StreamReader(stream, Encoding.UTF8)) { SupportMultipleContent = true })
                {
                    var serializer = JsonSerializer.CreateDefault();
                    // Read moves onto the start of the next value and Deserialize consumes it. For
                    // example, the body {"a":1}{"a":2} yields two items.
                    while (reader.Read())
                        yield return serializer.Deserialize<T>(reader);
                }
            }
        }

        /// <summary>
        /// ApiCallEnded is raised in finally, so it follows ApiCallStared even when the request
        /// throws. A silent call raises neither.
        /// </summary>
        private async Task<string> SendAsync(HttpMethod method, string url, object data, string token, bool silent)
        {
            if (!silent) ApiCallStared?.Invoke();
            try
            {
                using (var client = CreateClient(token))
                using (var message = CreateMessage(method, url, data))
                using (var response = await Send(client, message, HttpCompletionOption.ResponseContentRead, CancellationToken.None).ConfigureAwait(false))
                {
                    await EnsureSuccess(response).ConfigureAwait(false);
                    using (var stream = await OpenContent(response).ConfigureAwait(false))
                    using (var reader = new StreamReader(stream, Encoding.UTF8))
                        return await reader.ReadToEndAsync().ConfigureAwait(false);
                }
            }
            finally
            {
                if (!silent) ApiCallEnded?.Invoke();
            }
        }

        /// <summary>
        /// Each request gets its own client from the factory, so the headers set here apply only to
        /// that request.
        /// </summary>
        private HttpClient CreateClient(string token)
        {
            var client = _httpClientFactory.CreateClient();
            if (!string.IsNullOrEmpty(token))
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token);
            // A culture with an empty name, such as the invariant culture, sends no header.
            if (_culture != null && !string.IsNullOrEmpty(_culture.Name))
                client.DefaultRequestHeaders.AcceptLanguage.Add(new StringWithQualityHeaderValue(_culture.Name));
            return client;
        }

        private static HttpRequestMessage CreateMessage(HttpMethod method, string url, object data)
        {
            var message = new HttpRequestMessage(method, url);
            // Only POST carries a body. When data is null, it still sends an empty
            // application/json body.
            if (method == HttpMethod.Post)
                message.Content = new StringContent(data == null ? "" : JsonConvert.SerializeObject(data), Encoding.UTF8, "application/json");
            return message;
        }

        private async Task<HttpResponseMessage> Send(HttpClient client, HttpRequestMessage message, HttpCompletionOption option, CancellationToken cancellationToken)
        {
            _logger?.LogDebug("{method} {url}", message.Method, message.RequestUri);
            try
            {
                return await client.SendAsync(message, option, cancellationToken).ConfigureAwait(false);
            }
            catch (HttpRequestException ex)
            {
                // An HttpRequestException means the server could not be reached. It is logged and
                // rethrown as NoConnectionException with the original as inner exception.
                _logger?.LogError(ex, "{method} {url}", message.Method, message.RequestUri);
                throw new NoConnectionException(ex.Message, ex);
            }
            catch (TaskCanceledException ex) when (!cancellationToken.IsCancellationRequested)
            {
                // HttpClient reports its timeout as a cancellation.
                _logger?.LogError(ex, "{method} {url}", message.Method, message.RequestUri);
                // This handler runs only while the caller's token is not cancelled, so a requested
                // cancellation leaves Send as the original TaskCanceledException. SendAsync passes
                // CancellationToken.None, so every cancellation there becomes
                // NoConnectionException.
                throw new NoConnectionException(ex.Message, ex);
            }
        }

        private async Task EnsureSuccess(HttpResponseMessage response)
        {
            // On a failure status, the body is read (unpacked if gzip) into the exception. Its
            // message is that body, or for example "404 NotFound" when the body is blank.
            if (response.IsSuccessStatusCode)
                return;
            string content;
            using (var stream = await OpenContent(response).ConfigureAwait(false))
            using (var reader = new StreamReader(stream, Encoding.UTF8))
                content = await reader.ReadToEndAsync().ConfigureAwait(false);
            _logger?.LogError("{url}: {status} {content}", response.RequestMessage?.RequestUri, (int)response.StatusCode, content);
            throw new ApiException(response.StatusCode, content);
        }

        private static bool IsGzip(HttpResponseMessage response)
        {
            // Content-Encoding values are compared without regard to case.
            return response.Content.Headers.ContentEncoding.Any(e => string.Equals(e, "gzip", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The server compresses some replies (Content-Encoding gzip) whether or not the request
        /// asked for it, so the body is unpacked here.
        /// </summary>
        private static async Task<Stream> OpenContent(HttpResponseMessage response)
        {
            var stream = await response.Content.ReadAsStreamAsync().ConfigureAwait(false);
            // The GZipStream owns the response stream, so disposing the returned stream closes
            // both.
            return IsGzip(response) ? new GZipStream(stream, CompressionMode.Decompress) : stream;
        }

        private static T Deserialize<T>(string content)
        {
            // An empty or whitespace body gives default(T): null for reference types, 0 for int.
            if (string.IsNullOrWhiteSpace(content))
                return default(T);
            return JsonConvert.DeserializeObject<T>(content);
        }
    }
}
