/*
 * Returns as JSON every record that PpsArbeitsgaengeData.GetAll yields for the client (ManId) of a
 * named connection. The connection name in the route selects a DataConnection from the injected
 * ConnectionsManager. On failure the exception's message is logged and the exception is rethrown,
 * so ASP.NET Core produces the error response.
 */
using Microsoft.AspNetCore.Mvc;
using System.Data;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
	[ApiController]
	[Route("api/[controller]")]
	public class PpsArbeitsgaengeController : ControllerBase
	{
		private readonly ILogger<PpsArbeitsgaengeController> _logger;
		private readonly ConnectionsManager _connectionsManager;

		public PpsArbeitsgaengeController(ILogger<PpsArbeitsgaengeController> logger, ConnectionsManager connectionManager)
		{
			_logger = logger;
			_connectionsManager = connectionManager;
		}
		[Route("get/{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult Get(string connName)
		{
			try
			{
				DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				var result = PpsArbeitsgaengeData.GetAll(conn, null, dataConnection.ManId);

				_logger.LogInformation("PpsArbeitsgaengeController: 'Get'-request ausgeführt.");

				return Ok(result);
			}
			catch (Exception ex)
			{
				_logger.LogError("PpsArbeitsgaengeController: 'Get': {ex}", ex.Message);
				// throw; rethrows the same exception with its stack trace intact, while this log
				// entry keeps only the message text.
				throw;
			}
		}
	}
}
