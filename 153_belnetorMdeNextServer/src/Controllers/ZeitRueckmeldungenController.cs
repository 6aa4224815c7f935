/*
 * Exposes two endpoints for batches of time feedback. One reads the batches already started for an
 * employee number, and the other stores a posted batch. Both look up the connection by the route's
 * name and call MdeRueckmeldungenData with that connection's ManId and no transaction. Both answer
 * 200 OK.
 */
using belnetor.Data;
using belnetor.MdeNext.Data;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

/// <summary>
/// Batches of time feedback (several production orders booked together), called by the app as
/// "api/zeitrueckmeldungen/...".
/// </summary>
[ApiController]
[Route("api/[controller]")]
public class ZeitRueckmeldungenController : ControllerBase
{
    private readonly ILogger<ZeitRueckmeldungenController> _logger;
    private readonly ConnectionsManager _connectionsManager;

    public ZeitRueckmeldungenController(ILogger<ZeitRueckmeldungenController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    [Route("getstartedbatches/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetStartedBatches(string connName, [FromQuery] string mitarbeiterNummer)
    {
        _logger.LogInformation("ZeitRueckmeldungenController: 'GetStartedBatches' Verbindung: '{connName}' Mitarbeiter: '{mitarbeiterNummer}'", connName, mitarbeiterNummer);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        // The result is filtered by the connection's ManId and the employee number from the query
        // string, and it is returned as it comes.
        var ret = MdeRueckmeldungenData.GetStartetBatches(conn.GetDbConnection(), null, conn.ManId, mitarbeiterNummer);

        return Ok(ret);
    }

    [Route("savebatch/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult SaveBatch(string connName, [FromBody] MdeRueckmeldungBatchItem batchItem)
    {
        _logger.LogInformation("ZeitRueckmeldungenController: 'SaveBatch' Verbindung: '{connName}' Batch: '{batchId}'", connName, batchItem.BatchId);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        // The save returns nothing, so the response is an empty 200 OK. An exception thrown while
        // saving is not caught in this method.
        MdeRueckmeldungenData.SaveBatch(conn.GetDbConnection(), null, conn.ManId, batchItem);

        return Ok();
    }
}
