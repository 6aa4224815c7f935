/*
 * Serves the MdeFarben data for a named connection through a single GET endpoint. It loads the
 * data with MdeFarbenData.Get on that connection's DbConnection.
 */
using belnetor.Data;
using belnetor.MdeNext.Data;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class MdeFarbenController : ControllerBase
{
    private readonly ILogger<MdeFarbenController> _logger;
    private readonly ConnectionsManager _connectionsManager;

    public MdeFarbenController(ILogger<MdeFarbenController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    [Route("get/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult Get(string connName)
    {
        // On failure it logs only the exception message, then rethrows with throw;. This keeps the
        // original stack trace and leaves the error response to the framework.
        try
        {
            DataConnection conn = _connectionsManager.GetDataConnection(connName);
            var dbConn = conn.GetDbConnection();
            var result = MdeFarbenData.Get(dbConn, null);
            _logger.LogInformation("MdeFarbenController: 'Get'-request ausgeführt.");

            return Ok(result);
        }
        catch (Exception ex)
        {
            _logger.LogError("MdeFarbenController: 'Get': {ex}", ex.Message);
            throw;
        }
    }
}
