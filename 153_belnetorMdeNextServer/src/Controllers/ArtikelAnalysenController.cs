/*
 * Serves GET requests for an article's analysis characteristics. The connection is looked up by
 * the route's name through the injected ConnectionsManager. ArtikelAnalysenMerkmaleData is then
 * queried with that connection's ManId, the article number and auspraegungId from the query
 * string, and no transaction. Its result is returned as 200 OK without changes.
 */
using belnetor.Data;
using belnetor.MdeNext.Data;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

/// <summary>
/// Analysis characteristics of an article, called by the app as "api/artikelanalysen/{connName}".
/// </summary>
[ApiController]
[Route("api/[controller]")]
public class ArtikelAnalysenController : ControllerBase
{
    private readonly ILogger<ArtikelAnalysenController> _logger;
    private readonly ConnectionsManager _connectionsManager;

    public ArtikelAnalysenController(ILogger<ArtikelAnalysenController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    [Route("{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult Get(string connName, [FromQuery] string artikelnummer, [FromQuery] int auspraegungId)
    {
        _logger.LogInformation("ArtikelAnalysenController: 'Get' Verbindung: '{connName}' Artikel: '{artikelnummer}'", connName, artikelnummer);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        // Null is passed as the transaction argument, so the read joins no open transaction.
        var ret = ArtikelAnalysenMerkmaleData.Get(conn.GetDbConnection(), null, conn.ManId, artikelnummer, auspraegungId);

        return Ok(ret);
    }
}
