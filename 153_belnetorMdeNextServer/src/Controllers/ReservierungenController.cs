/*
 * Lists reservations for an article through ReservierungenData.Get, optionally narrowed by
 * auspraegungId and platzId and scoped to the named connection's ManId. On success it logs the
 * three filter values, and on failure it logs the message and rethrows.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using System.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
	[ApiController]
	[Route("api/[controller]")]
	public class ReservierungenController : ControllerBase
	{
		private readonly ILogger<ReservierungenController> _logger;
		private readonly ConnectionsManager _connectionsManager;

		public ReservierungenController(ILogger<ReservierungenController> logger, ConnectionsManager connectionManager)
		{
			_logger = logger;
			_connectionsManager = connectionManager;
		}

		[Route("{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult Get(string connName, [FromQuery] string artikel, [FromQuery] int? auspraegungId, [FromQuery] int? platzId)
		{
			try
			{
				DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				var result = ReservierungenData.Get(conn, null, dataConnection.ManId, artikel, auspraegungId, platzId);

				_logger.LogInformation("ReservierungenController: 'Get'-request für Parameter: {artikel}:{auspraegungId}:{platzId}" + "ausgeführt.", artikel, auspraegungId, platzId);

				return Ok(result);
			}
			catch (Exception ex)
			{
				_logger.LogError("ReservierungenController: 'Get': {ex}", ex.Message);
				throw;
			}
		}
	}
}
