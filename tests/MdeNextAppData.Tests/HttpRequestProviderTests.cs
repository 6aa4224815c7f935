/*
 * Tests for HttpRequestProvider's error mapping, streamed JSON reading and compressed downloads.
 * All but one case answer requests in-process through FakeServer. The unreachable-server case uses
 * a real client factory from the DI container, because only a real connection attempt can fail to
 * connect.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using belnetor.Extensions.DataSync;
using belnetor.Extensions.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace MdeNextAppData.Tests
{
    public class HttpRequestProviderTests
    {
        [Fact]
        public async Task Error_status_becomes_ApiException_with_status_and_busy_callbacks_pair_up()
        {
            // Counts the busy callbacks, to show that the end callback also runs when the call
            // fails.
            var started = 0; var ended = 0;
            var provider = new HttpRequestProvider(NullLogger.Instance,
                new FakeServer(r => new HttpResponseMessage(HttpStatusCode.NotFound) { Content = new StringContent("Sollbeleg fehlt") }))
            { ApiCallStared = () => started++, ApiCallEnded = () => ended++ };

            // A 404 reply to a POST with no body must raise ApiException instead of returning.
            var ex = await Assert.ThrowsAsync<ApiException>(() => provider.PostAsync("http://host/api/mdesollbeleg/lockBeleg/x", null));

            Assert.Equal(HttpStatusCode.NotFound, ex.StatusCode);
            // The reply body text must become the exception message.
            Assert.Equal("Sollbeleg fehlt", ex.Message);
            Assert.Equal((1, 1), (started, ended));
        }

        [Fact]
        public async Task Unreachable_server_becomes_NoConnectionException()
        {
            // A real factory from the DI container is needed here, because FakeServer always
            // answers.
            var factory = new ServiceCollection().AddHttpClient().BuildServiceProvider().GetRequiredService<IHttpClientFactory>();
            var provider = new HttpRequestProvider(NullLogger.Instance, factory);

            // Nothing is expected to listen on the target port, so the connect error must be
            // mapped to NoConnectionException.
            await Assert.ThrowsAsync<NoConnectionException>(() => provider.GetAsync<long>("http://127.0.0.1:1/api/datasync/timestamp"));
        }

        [Fact]
        public void Streamed_items_are_read_one_after_the_other()
        {
            // Two JSON objects back to back with no separator or enclosing array, as the sync
            // server streams them.
            var body = "{\"Table\":\"A\",\"Data\":[\"Id\",\"1\"]}{\"Table\":\"B\",\"Data\":[\"Id\",\"2\",\"3\"]}";
            var provider = new HttpRequestProvider(NullLogger.Instance,
                new FakeServer(r => new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(body) }));

            // The items are read lazily; ToList drains the stream in order.
            var items = provider.GetStreamedItems<SyncDefinitionData>("http://host/api/datasync/c/Data", new SyncRequest()).ToList();

            Assert.Equal(new[] { "A", "B" }, items.Select(i => i.Table));
            Assert.Equal(new[] { "Id", "2", "3" }, items[1].Data);
        }

        [Fact]
        public async Task Download_unpacks_a_gzip_encoded_reply()
        {
            var packed = new MemoryStream();
            // leaveOpen true keeps the MemoryStream usable, and disposing the GZipStream writes
            // the gzip trailer before ToArray reads the bytes.
            using (var gz = new GZipStream(packed, CompressionMode.Compress, true))
                gz.Write(Encoding.UTF8.GetBytes("SQLite format 3"));
            var provider = new HttpRequestProvider(NullLogger.Instance, new FakeServer(r =>
            {
                var content = new ByteArrayContent(packed.ToArray());
                // The Content-Encoding header tells the provider to unpack the body before writing
                // it to the target.
                content.Headers.ContentEncoding.Add("gzip");
                return new HttpResponseMessage(HttpStatusCode.OK) { Content = content };
            }));
            var target = new MemoryStream();

            await provider.DownloadAsync("http://host/api/datasync/c/Database", new SyncRequest(), target, null);

            // The target must hold the unpacked text, not the compressed bytes.
            Assert.Equal("SQLite format 3", Encoding.UTF8.GetString(target.ToArray()));
        }
    }
}
