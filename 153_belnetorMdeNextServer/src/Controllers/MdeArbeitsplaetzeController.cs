/*
 * Reads MdeArbeitsplaetzeData for the connection's ManId, either as the whole list or for one
 * arbeitsplatz named in the query. Both actions resolve the named data connection and open its
 * database connection. They return the data layer's result with 200 and log any error's message
 * before rethrowing it.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class MdeArbeitsplaetzeController : ControllerBase
{
    private readonly ILogger<MdeArbeitsplaetzeController> _logger;
    private readonly ConnectionsManager _connectionsManager;


    public MdeArbeitsplaetzeController(ILogger<MdeArbeitsplaetzeController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    /// <summary>
    /// Answers GET api/MdeArbeitsplaetze/{connName} and calls the three-argument Get overload,
    /// which has no arbeitsplatz filter.
    /// </summary>
    [Route("{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult Get(string connName)
    {
        try
        {
            var conn = _connectionsManager.GetDataConnection(connName);
            var conBelnetor = conn.GetDbConnection();
            var result = MdeArbeitsplaetzeData.Get(conBelnetor, null, conn.ManId);
            _logger.LogInformation("MdeArbeitsplaetzeController: 'Get' ausgeführt.");
            return Ok(result);
        }
        catch (Exception ex)
        {
            _logger.LogError("MdeArbeitsplaetzeController: 'Get': {ex}", ex.Message);
            throw;
        }
    }

    [Route("getarbeitsplatz/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetArbeitsplatz(string connName, [FromQuery] string arbeitsplatz)
    {
        try
        {
            var conn = _connectionsManager.GetDataConnection(connName);
            var conBelnetor = conn.GetDbConnection();
            // Uses the four-argument overload of MdeArbeitsplaetzeData.Get and passes the
            // arbeitsplatz query string unchanged.
            var result = MdeArbeitsplaetzeData.Get(conBelnetor, null, conn.ManId, arbeitsplatz);
            // Log entries for this action carry the label 'GetMitarbeiter', so search the logs
            // under that name rather than GetArbeitsplatz.
            _logger.LogInformation("MdeArbeitsplaetzeController: 'GetMitarbeiter' ausgeführt.");
            return Ok(result);
        }
        catch (Exception ex)
        {
            _logger.LogError("MdeArbeitsplaetzeController: 'GetMitarbeiter' : {ex}", ex.Message);
            throw;
        }
    }
}
