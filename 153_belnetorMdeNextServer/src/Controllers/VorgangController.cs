/*
 * Reads Vorgang records for a named connection, either one by id or through a search whose flags
 * are parsed from the bereich string. Both endpoints derive isVk from bereich and call VorgangData
 * with the connection's ManId. Failures, including a null bereich, which throws at ToUpper, are
 * logged by message and rethrown.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using System.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
	[ApiController]
	[Route("api/[controller]")]
	public class VorgangController : ControllerBase
	{
		private readonly ILogger<VorgangController> _logger;
		private readonly ConnectionsManager _connectionsManager;

		public VorgangController(ILogger<VorgangController> logger, ConnectionsManager connectionManager)
		{
			_logger = logger;
			_connectionsManager = connectionManager;
		}

		[Route("get/{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult GetVorgang(string connName, [FromQuery] string bereich, [FromQuery] int vorId)
		{
			try
			{
				DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				// Only an exact "VK", in any letter case, counts as VK here; every other value
				// selects the non-VK area.
				var isVk = bereich.ToUpper() == "VK";

				// A null result is replaced by an empty VorgangItem, so the client receives an
				// object rather than an empty body.
				var result = VorgangData.GetItem(conn, null, dataConnection.ManId, isVk, vorId) ?? new VorgangItem();

				_logger.LogInformation("VorgangController: 'GetVorgang' für Parameter: {bereich}:{vorId} ausgeführt." , bereich, vorId);

				return Ok(result);
			}
			catch (Exception ex)
			{
				_logger.LogError("VorgangController: 'GetVorgang': {ex}", ex.Message);
				throw;
			}
		}

		[Route("search/{connName}")]
		[AcceptVerbs("GET")]
		public IActionResult Search(string connName, [FromQuery] string bereich, [FromQuery] SearchParameters searchPrms)
		{
			try
			{
				DataConnection dataConnection = _connectionsManager.GetDataConnection(connName);
				IDbConnection conn = dataConnection.GetDbConnection();

				var result = new SearchResult<VorgangItem>();

				// The flags are substring tests on the upper-cased bereich, so they can combine.
				// For example, "vkVorgangOnly" sets isVk, isVorgang and isVorgangOnly but not
				// isVorgangOnlyOpen, and "VorgangOpen" also sets isVorgang. Unlike in GetVorgang,
				// VK only needs to be a prefix here.
				var isVk = bereich.ToUpper().StartsWith("VK");
				var isVorgang = bereich.ToUpper().Contains("VORGANG");
				var isVorgangOnly = bereich.ToUpper().Contains("VORGANGONLY");
				var isVorgangOnlyOpen = bereich.ToUpper().Contains("VORGANGOPEN");

				result = VorgangData.SearchOpened(conn, null, dataConnection.ManId, isVk, isVorgang, isVorgangOnly, isVorgangOnlyOpen, searchPrms);

				_logger.LogInformation("VorgangController: 'Search' für Parameter: {bereich}:{searchPrms} ausgeführt.", bereich, searchPrms);

				return Ok(result);
			}
			catch (Exception ex)
			{
				_logger.LogError("VorgangController: 'Search': {ex}", ex.Message);
				throw;
			}
		}
	}
}
