/*
 * Test double that lets code taking an IHttpClientFactory run against canned replies: one instance
 * is both the factory and the handler of every client it creates.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace MdeNextAppData.Tests
{
    /// <summary>Hands out clients whose requests are answered in-process by a function.</summary>
    sealed class FakeServer : HttpMessageHandler, IHttpClientFactory
    {
        readonly Func<HttpRequestMessage, HttpResponseMessage> _answer;
        public FakeServer(Func<HttpRequestMessage, HttpResponseMessage> answer) => _answer = answer;
        /// <summary>
        /// The client name is ignored. disposeHandler false keeps the shared handler usable after a
        /// client is disposed.
        /// </summary>
        public HttpClient CreateClient(string name) => new HttpClient(this, false);
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken ct)
            => Task.FromResult(_answer(request));
    }
}
