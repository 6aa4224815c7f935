/*
 * Exposes three GET endpoints over SeriennummerData for one named connection: a paged stock
 * listing for a place, article and variant, a check whether a given serial number is in stock, and
 * the Sperrgrund of a serial number. Each endpoint resolves the DataConnection by name, passes its
 * ManId with the query values, and returns the data layer's result as JSON. Each logs its
 * parameters on success, and on failure logs only the message before rethrowing.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using System.Data;
using belnetor.MdeNext.Data;
using belnetor.Mde.Next.Data;

namespace belnetor.MdeNext.Server.Controllers
{
	[ApiController]
	[Route("api/[controller]")]
	public class SeriennummerController : ControllerBase
	{
		private readonly ILogger<SeriennummerController> _logger;
		private readonly ConnectionsManager _connectionsManager;

		public SeriennummerController(ILogger<SeriennummerController> logger, ConnectionsManager connectionManager)
		{
			_logger = logger;
			_connectionsManager = connectionManager;
		}

		[Route("getbestand/{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult GetFaBeleg4Zeit(string connName, [FromQuery] int platzId, [FromQuery] string artikel, [FromQuery] int auspraegungId, [FromQuery] int? page = null, [FromQuery] int? pagesize = null)
		{
			try
			{
				DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				var result = SeriennummerData.GetBestandPaged(conn, null, dataConnection.ManId, platzId, artikel, auspraegungId, page, pagesize);

				_logger.LogInformation("SeriennummerController: 'GetFaBeleg4Zeit' für Parameter: {platzId}:{artikel}:{auspraegungId}:{page}:{pagesize} ausgeführt.", platzId, artikel, auspraegungId, page, pagesize);

				return Ok(result);
			}
			catch (Exception ex)
			{
				_logger.LogError("SeriennummerController: 'GetFaBeleg4Zeit': {ex}", ex.Message);
				throw;
			}
		}

		[Route("inbestand/{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult SeriennummerInBestand(string connName, [FromQuery] string artikel, [FromQuery] int auspraegungId, [FromQuery] string serienNummer)
		{
			try
			{
				DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				var result = SeriennummerData.SerienNummerInBestand(conn, null, dataConnection.ManId, artikel, auspraegungId, serienNummer);

				_logger.LogInformation("SeriennummerController: 'SeriennummerInBestand' für Parameter: {artikel}:{auspraegungId}:{serienNummer} " + "ausgeführt.", artikel, auspraegungId, serienNummer);

				return Ok(result);
			}
			catch (Exception ex)
			{
				_logger.LogError("SeriennummerController: 'SeriennummerInBestand': {ex}", ex.Message);
				throw;
			}
		}

		[Route("sperrgrund/{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult GetSeriennummerSperrgrund(string connName, [FromQuery] string artikel, [FromQuery] int auspraegungId, [FromQuery] string seriennummer)
		{
			try
			{
				DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				var result = SeriennummerData.GetSeriennummerSperrgrund(conn, null, dataConnection.ManId, artikel, auspraegungId, seriennummer);

				// The log prefix here reads SeriennummernController, so searches for these log
				// entries need that spelling.
				_logger.LogInformation("SeriennummernController: 'GetSeriennummerSperrgrund' für Parameter: {artikel}:{auspraegungId}" + ":{seriennummer}", artikel, auspraegungId, seriennummer);

				return Ok(result);
			}
			catch (Exception ex)
			{
				_logger.LogError("SeriennummernController: 'GetSeriennummerSperrgrund': {ex}", ex.Message);
				throw;
			}
		}
	}
}
