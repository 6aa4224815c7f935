/*
 * Drives scales over HTTP. It lists the scales of a connection's ManId, returns a scale's
 * configuration, and runs weighing commands on a scale object built by WaageData. Every endpoint
 * resolves the DataConnection by name; config and command also pass its User. Errors go back to
 * the caller instead of being rethrown: Get answers 400 with the message, and Command answers 200
 * with a WaageReply built from the exception.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using System.Data;
using belnetor.Waage;
using belnetor.Waage.Core;

namespace belnetor.MdeNext.Server.Controllers
{
	[ApiController]
	[Route("api/[controller]")]
	public class WaageController : ControllerBase
	{
		private readonly ILogger<ArtikelController> _logger;
		private readonly ConnectionsManager _connectionsManager;

		public WaageController(ILogger<ArtikelController> logger, ConnectionsManager connectionManager)
		{
			_logger = logger;
			_connectionsManager = connectionManager;
		}

		[Route("{connName}")]
		[HttpGet]
		public IActionResult Get(string connName)
		{
			try
			{
				DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				var result = WaageData.Get(conn, dataConnection.ManId);

				return Ok(result);
			}
			catch (Exception ex)
			{
				// The message text becomes the body of a 400 response.
				return BadRequest(ex.Message);
			}
		}

		[Route("config")]
		[HttpPost]
		public IActionResult GetWaageConfig(WaageConfigRequest request)
		{
			// A missing request or connection name yields 200 with an empty body. This endpoint
			// has no catch, so exceptions from the data layer propagate to the framework.
			if (request == null)
			{
				return Ok();
			}

			if (string.IsNullOrEmpty(request.connectionName))
			{
				return Ok();
			}

			DataConnection dataConnection = _connectionsManager.GetDataConnection(request.connectionName);

			var waageConfig = WaageData.GetWaageConfig(dataConnection.GetDbConnection(), dataConnection.User, dataConnection.ManId, request);

			return Ok(waageConfig);
		}

		[Route("command")]
		[AcceptVerbs("POST")]
		public IActionResult Command(WaageCommandRequest request)
		{
			try
			{
				// Each guard below ends in an empty 200: no request, no connection name, no scale
				// for WaageId, or the command Unknown. Callers therefore have to treat an empty
				// body as "nothing done".
				if (request == null)
				{
					return Ok();
				}

				if (string.IsNullOrEmpty(request.ConnectionName))
				{
					return Ok();
				}

				DataConnection dataConnection = _connectionsManager.GetDataConnection(request.ConnectionName);

				belnetor.Waage.Core.Waage waage = WaageData.GetWaage(dataConnection.GetDbConnection(), dataConnection.User, dataConnection.ManId, request.WaageId);

				if (waage == null)
				{
					return Ok();
				}

				if (request.Command == WaageCommand.Unknown)
				{
					return Ok();
				}

				if (request.Command == WaageCommand.Wiegen)
				{
					// A positive TaraGewicht is applied as tare before weighing. If Tara replies
					// with an error, it becomes an exception, the catch below turns it into a
					// WaageReply, and the weighing does not run.
					if (request.TaraGewicht > 0)
					{
						WaageReply? waageReply = waage?.Tara(request.TaraGewicht);

						if (waageReply != null && waageReply.MessageType == MessageType.Error)
						{
							throw new Exception(waageReply.Message);
						}
					}

					return Ok(waage?.Wiegen(request.WithPrint, request.ProtocolId, request.Memo, request.MachineId, request.MdeBelId, request.MdeBelPosId));
				}
				else if (request.Command == WaageCommand.Zuwiegen)
				{
					return Ok(waage.Zuwiegen(request.WithPrint, request.ProtocolId, request.Memo, request.MachineId, request.MdeBelId, request.MdeBelPosId));
				}
				else if (request.Command == WaageCommand.ReferenzAnzahl)
				{
					return Ok(waage.ReferenzAnzahl(request.ReferenzAnzahl, request.ReferenzGewichtId, request.WithPrint));
				}
				else if (request.Command == WaageCommand.Zaehlen)
				{
					return Ok(waage.Zaehlen(request.ReferenzGewichtId, request.WithPrint, request.Memo, request.MachineId, request.MdeBelId, request.MdeBelPosId));
				}
				else if (request.Command == WaageCommand.Tara)
				{
					return Ok(waage.Tara(request.TaraGewicht));
				}
				else if (request.Command == WaageCommand.Tarieren)
				{
					// Tarieren reads the current weight while the scale may still be moving and
					// sets that gross weight as the tare. If no weight reading comes back, control
					// falls through to the empty Ok().
					var waageReply = waage?.WiegenInBewegung();
					if (waageReply != null && waageReply.GewichtLesenReply != null)
					{
						return Ok(waage?.Tara(waageReply.GewichtLesenReply.Bruttogewicht));
					}
				}

				return Ok();
			}
			catch (Exception ex)
			{
				_logger.LogError(ex.Message);
				// Every failure, including a tare error, is still answered with 200, and the error
				// is carried in the WaageReply body; only the message is logged.
				WaageReply response = WaageReply.FromException(ex);
				return Ok(response);
			}
		}
	}
}
