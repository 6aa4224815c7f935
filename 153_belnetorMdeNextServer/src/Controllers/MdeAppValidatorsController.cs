/*
 * Validates an Arbeitsgang number and an Arbeitsplatz number in one GET call and reports the
 * result as a ValidationMessage in a 200 body, not through an HTTP error status. Both checks go
 * through FaBelegData with the connection's ManId.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class MdeAppValidatorsController : ControllerBase
{
    private readonly ILogger<MdeAppValidatorsController> _logger;
    private readonly ConnectionsManager _connectionsManager;


    public MdeAppValidatorsController(ILogger<MdeAppValidatorsController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    [Route("agapactive/{connName}/{agnummer}/{apnummer}")]
    [AcceptVerbs("GET")]
    public IActionResult AgApActive(string connName, string agnummer, string apnummer)
    {
        // These two calls sit outside the try block, so a failure while resolving the connection
        // is not logged here and propagates directly.
        var conn = _connectionsManager.GetDataConnection(connName);
        var conBelnetor = conn.GetDbConnection();
        try
        {
            // The Arbeitsgang check runs first and returns at once on failure. If both are
            // inactive, only the Arbeitsgang error is reported and ArbeitsplatzActive is never
            // queried.
            if (!FaBelegData.ArbeitsgangActive(conBelnetor, null, conn.ManId, agnummer)) {
                return Ok(new ValidationMessage(ValidationMessageType.Error, "Arbeitgang kann nicht initaliziert werden."));
            }
            if (!FaBelegData.ArbeitsplatzActive(conBelnetor, null, conn.ManId, apnummer)) {
                return Ok(new ValidationMessage(ValidationMessageType.Error, "Arbeitsplatz kann nicht initaliziert werden."));
            }
            _logger.LogInformation("MdeAppValidatorsController: 'AgApActive' für Parameter ausgeführt.");
            // Reached only when both checks pass. The client must read the message type, because
            // success and failure share status 200.
            return Ok(new ValidationMessage(ValidationMessageType.Ok));
        }
        catch (Exception ex)
        {
            _logger.LogError("MdeAppValidatorsController: 'AgApActive': {ex}", ex.Message);
            throw;
        }
    }
}
