using System;
using System.Net;

namespace belnetor.Extensions.Http
{
    /// <summary>The server could not be reached (no route, refused, timed out).</summary>
    public class NoConnectionException : Exception
    {
        public NoConnectionException(string message, Exception innerException) : base(message, innerException) { }
    }

    /// <summary>The server answered with a status code other than success.</summary>
    public class ApiException : Exception
    {
        public ApiException(HttpStatusCode statusCode, string content)
            : base(string.IsNullOrWhiteSpace(content) ? $"{(int)statusCode} {statusCode}" : content)
        {
            StatusCode = statusCode;
            Content = content;
        }

        public HttpStatusCode StatusCode { get; }
        public string Content { get; }
    }
}
