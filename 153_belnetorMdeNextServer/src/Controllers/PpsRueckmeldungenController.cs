/*
 * Answers one GET with the quantity that PPSRueckmeldungenData.GetGemeldeteMenge reports for the
 * faBelId, faBelPosId, artikelnummer, auspraegungId and typ given in the query string. The route's
 * connection name picks the DataConnection, whose ManId scopes the lookup. On failure the message
 * is logged and the exception is rethrown to the framework.
 */
using Microsoft.AspNetCore.Mvc;
using System.Data;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
	[ApiController]
	[Route("api/[controller]")]
	public class PpsRueckmeldungenController : ControllerBase
	{
		private readonly ILogger<PpsArbeitsgaengeController> _logger;
		private readonly ConnectionsManager _connectionsManager;

		public PpsRueckmeldungenController(ILogger<PpsArbeitsgaengeController> logger, ConnectionsManager connectionManager)
		{
			_logger = logger;
			_connectionsManager = connectionManager;
		}

		[Route("gemeldetemenge/{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult GetGemeldeteMenge(
			string connName,
			[FromQuery] int faBelId,
			[FromQuery] int faBelPosId,
			[FromQuery] string artikelnummer,
			[FromQuery] int auspraegungId,
			[FromQuery] short typ
		)
		{
			try
			{
				var dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				var result = PPSRueckmeldungenData.GetGemeldeteMenge(conn, null, dataConnection.ManId, faBelId, faBelPosId, artikelnummer, auspraegungId, typ);

				_logger.LogInformation("PpsRueckmeldungenController: 'GetGemeldeteMenge'-request ausgeführt.");

				return Ok(result);
			}
			catch (Exception ex)
			{
				_logger.LogError("PpsRueckmeldungenController: 'GetGemeldeteMenge': {ex}", ex.Message);
				throw;
			}
		}
	}
}
