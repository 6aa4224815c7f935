/*
 * Serves app updates from an Update folder beside the server's binaries. It reports the server's
 * own assembly version, finds the highest version among the .msixbundle or .apk files, and returns
 * a chosen file gzip-compressed. GetPath creates the folder when it is missing, so an empty folder
 * yields an empty version string or a FileNotFoundException rather than a directory error.
 * GetVersionAPK and GetAPK reuse the same helpers with the platform fixed to Android.
 */
using belnetor.Data;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.JSInterop.Infrastructure;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;

namespace belnetor.MdeNext.Server.Controllers
{
	public class VersionResponse
	{
		public string Version { get; set; }
	}

	[ApiController]
	[Route("api/[controller]")]
	public class UpdateController : ControllerBase
	{
		private readonly ILogger<UpdateController> _logger;

		public UpdateController(ILogger<UpdateController> logger)
		{
			_logger = logger;
		}

		[Route("GetMdeNextServerVersion")]
		[AcceptVerbs("GET")]
		public IActionResult GetMdeNextServerVersion()
		{
			try
			{
				_logger.LogInformation("GetMdeNextServerVersion");

				return Ok(new VersionResponse() { Version = GetMdeNextVersion() });
			}
			catch (Exception e)
			{
				_logger.LogError(e, e.Message);

				throw;
			}
		}

		[Route("GetLatestVersion/{platform}")]
		[AcceptVerbs("GET")]
		public IActionResult GetLatestVersion(string platform)
		{
			try
			{
				_logger.LogInformation("GetVersion '{platform}'", platform);

				return Ok(GetLatestVersionName(platform));
			}
			catch (Exception e)
			{
				_logger.LogError(e, e.Message);

				throw;
			}
		}

		[Route("GetApp/{platform}/{version}")]
		[AcceptVerbs("POST")]
		public async Task<IActionResult> GetVersion(string platform, string version)
		{
			try
			{
				_logger.LogInformation("GetVersion '{platform}' Version {version}", platform, version);

				var path = GetPath();

				// The platform is compared case-insensitively with the name of Platform.WINDOWS,
				// and any other value is treated as Android. The version is matched as a
				// substring: "1.2" gives the pattern *1.2*.apk, which also matches app-1.2.3.apk,
				// and the first file that GetFiles returns wins.
				var extension = string.Equals(platform, Platform.WINDOWS.ToString(), StringComparison.OrdinalIgnoreCase) ? "*" + version + "*" + ".msixbundle" : "*" + version + "*" + ".apk";
				var file = Directory.GetFiles(path, extension).Select(c => Path.GetFileName(c)).FirstOrDefault();

				if (string.IsNullOrWhiteSpace(file))
				{
					throw new FileNotFoundException("No file found for version " + version);
				}

				// The header tells the client that the body is gzip data, so an HTTP client that
				// honors Content-Encoding unpacks it back to the original package bytes.
				var useGzip = true;
				if (useGzip)
				{
					Response.Headers.Add("Content-Encoding", "gzip");
				}

				var fileStream = new FileStream(Path.Combine(path, file),
								FileMode.Open,
								FileAccess.Read,
								FileShare.Read);

				long contentLength = fileStream.Length;

				if (useGzip)
				{
					// Create a compressed stream
					using (fileStream)
					using (var compressedStream = new MemoryStream())
					{
						// The whole package is compressed into memory before anything is sent. The
						// GZipStream must be disposed at the end of this using to flush its last
						// block. ToArray still works on the MemoryStream after GZipStream has
						// closed it.
						using (var gzipStream = new System.IO.Compression.GZipStream(compressedStream, System.IO.Compression.CompressionMode.Compress))
						{
							// Write compressed data to the output stream
							await fileStream.CopyToAsync(gzipStream);
						}

						fileStream.Dispose();

						// Set the content length header
						var compressedData = compressedStream.ToArray();
						// The download name is the package name with .zip appended, so
						// app-1.2.3.apk becomes app-1.2.3.apk.zip.
						contentLength = compressedData.Length;

						// Return the compressed stream
						return new FileStreamResult(new MemoryStream(compressedData), new Microsoft.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream"))
						{
							FileDownloadName = Path.GetFileName(file) + ".zip",
							EnableRangeProcessing = true,
							LastModified = DateTimeOffset.UtcNow
						};
					}
				}

				Response.Headers.Add("Content-Length", contentLength.ToString());

				// Set the content length header
				return new FileStreamResult(fileStream, new Microsoft.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream"))
				{
					FileDownloadName = Path.GetFileName(file) ?? "",
					EnableRangeProcessing = true,
					LastModified = DateTimeOffset.UtcNow
				};
			}
			catch (Exception e)
			{
				_logger.LogError(e, e.Message);

				throw;
			}
		}


		/// <summary>
		/// Version of the newest Android app, called by the app as "api/update/GetVersionAPK/{connName}".
		/// </summary>
		[Route("GetVersionAPK/{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult GetVersionAPK(string connName)
		{
			// the app reads this answer as a JSON string (GetAsync<string>)
			return new JsonResult(GetLatestVersionName(Platform.ANDROID.ToString()));
		}

		/// <summary>
		/// Download of the newest Android app, called by the app as "api/update/GetAPK/{connName}".
		/// </summary>
		[Route("GetAPK/{connName}")]
		[AcceptVerbs("POST")]
		public Task<IActionResult> GetAPK(string connName)
		{
			// GetAPK uses the highest .apk version. If no file name contains a version, that value
			// is "", and the pattern **.apk matches any .apk.
			return GetVersion(Platform.ANDROID.ToString(), GetLatestVersionName(Platform.ANDROID.ToString()));
		}

		private static string GetMdeNextVersion()
		{
			return Assembly.GetExecutingAssembly().GetName().Version?.ToString() ?? "unbekannt";
		}

		private static string GetLatestVersionName(string platform)
		{
			var path = GetPath();

			var extension = string.Equals(platform, Platform.WINDOWS.ToString(), StringComparison.OrdinalIgnoreCase) ? "*" + ".msixbundle" : "*" + ".apk";
			var files = Directory.GetFiles(path, extension).Select(c => Path.GetFileName(c)).OrderByDescending(c => c);
			var list = new List<Version>();

			foreach (var file in files)
			{
				// The regex takes the first run of two to four dot-separated numbers in a file
				// name, so app-1.10.0.apk yields 1.10.0. A component above int.MaxValue makes new
				// Version throw an OverflowException.
				var regex = new Regex(@"\d+(\.\d+){1,3}");
				Match match = regex.Match(file);

				if (match.Success)
				{
					var version = new Version(match.Value);
					list.Add(version);
					Console.WriteLine(version);
				}
			}

			// Version objects compare numerically, so 1.10.0 ranks above 1.9.0, which a plain
			// string sort would not do.
			return list.Count > 0 ? list.OrderByDescending(c => c).First().ToString() : "";
		}

		private static string GetPath()
		{
			// AppContext.BaseDirectory ends with a separator, so GetDirectoryName only strips that
			// separator and returns the base directory itself.
			var baseFolder = Path.GetDirectoryName(AppContext.BaseDirectory);
			var folder = Path.Combine(Path.Combine(baseFolder, "Update"));

			// Creating the folder first keeps Directory.GetFiles from throwing
			// DirectoryNotFoundException.
			if (!Directory.Exists(folder))
			{
				Directory.CreateDirectory(folder);
			}

			return folder;
		}
	}
}
