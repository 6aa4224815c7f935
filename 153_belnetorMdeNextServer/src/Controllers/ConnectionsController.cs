/*
 * Lets clients inspect and change the named data connections kept by the shared
 * ConnectionsManager. Clients can list them, set the global connection that
 * ConfigurationsController depends on, add one, or remove one by name. Each action delegates
 * straight to the manager and returns 200 once that call returns.
 */
using belnetor.Data;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class ConnectionsController : ControllerBase
{
    private readonly ConnectionsManager _connectionsManager;
    private readonly ILogger<ConnectionsController> _logger;
    public ConnectionsController(ILogger<ConnectionsController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    [HttpGet]
    public IActionResult Get()
    {
        _logger.LogInformation("ConnectionsController: 'Get'-request ausgeführt.");
        // Returns only the values of the manager's DataConnections dictionary, so clients see the
        // connection objects without their keys.
        return Ok(_connectionsManager.DataConnections.Values);
    }
    [HttpPost]
    [Route("AttachGlobal")]
    public IActionResult AttachGlobal([FromBody] DataConnection connection)
    {
        _connectionsManager.AttachGlobalConnection(connection);
        _logger.LogInformation("ConnectionsController: 'AttachGlobal': Globale Connection {connection} hinzugefügt.", connection);
        return Ok();
    }
    [HttpPost]
    [Route("Add")]
    public IActionResult AttachConnection([FromBody] DataConnection connection)
    {
        _connectionsManager.AttachConnection(connection);
        _logger.LogInformation("ConnectionsController: 'AttachGlobal': {connection} hinzugefügt.", connection);
        return Ok();
    }
    [HttpDelete]
    [Route("{connectionName}/Delete")]
    public IActionResult DeleteConnection(string connectionName)
    {
        // connectionName is the route segment before /Delete and is handed to DetachConnection as
        // is.
        _connectionsManager.DetachConnection(connectionName);
        _logger.LogInformation("ConnectionsController: 'AttachGlobal': {connectionName} entfernt.", connectionName);
        return Ok();
    }
}
