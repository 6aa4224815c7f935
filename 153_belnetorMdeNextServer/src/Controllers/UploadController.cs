/*
 * Accepts an UploadDataset for a named connection and passes it to UploadData.Save, scoped to the
 * connection's ManId. It also hands out a numeric timestamp. SaveBeleg has no catch block, so any
 * failure propagates straight to ASP.NET Core.
 */
using belnetor.MdeNext.Data;
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using System.Data;

namespace belnetor.MdeNext.Server.Controllers
{
	[ApiController]
	[Route("api/[controller]")]
	public class UploadController : ControllerBase
	{
		private readonly ILogger<UploadController> _logger;
		private readonly ConnectionsManager _connectionsManager;

		public UploadController(ILogger<UploadController> logger, ConnectionsManager connectionManager)
		{
			_logger = logger;
			_connectionsManager = connectionManager;
		}

		[Route("{connName}")]
		[AcceptVerbs("POST")]
		public IActionResult SaveBeleg(string connName, [FromBody] UploadDataset dataSet)
		{
			_logger.LogInformation("UploadController: 'SaveBeleg': Upload-Verbindung sichern für: '{connName}':{dataSet}.", connName, dataSet);

			DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
			IDbConnection conn = dataConnection.GetDbConnection();

			UploadData.Save(conn, null, dataConnection.ManId, dataSet);

			// The empty 200 is sent only after Save has returned without throwing.
			return Ok();
		}

		[Route("timestamp")]
		[AcceptVerbs("GET")]
		public IActionResult GetTimestamp()
		{
			_logger.LogInformation("UploadController: 'GetTimestamp': Timestamp request");

			// Local time in the format yyMMddHHmmssfff gives 15 digits, from the two-digit year
			// down to milliseconds. That fits in a long, and within one century the number grows
			// as time passes.
			return Ok(long.Parse(DateTime.Now.ToString("yyMMddHHmmssfff")));
		}
	}
}
