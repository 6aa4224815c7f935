/*
 * Tells whether a request's Accept-Encoding header mentions gzip, by a case-insensitive substring
 * test.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Net.Http.Headers;
using System;
using System.Linq;
using System.Text;

namespace belnetor.MdeNext.Server
{
    public static class HttpRequestExtensions
    {
        public static bool SupportsGZip(this HttpRequest request)
        {
            var acceptEncoding = request.Headers["Accept-Encoding"].ToString();

            // A header such as "br, GZIP" yields true, and an absent header yields false.
            return acceptEncoding.Contains("gzip", StringComparison.OrdinalIgnoreCase);
        }
    }
}
