/*
 * Exposes the configuration store over HTTP. Two GET actions read entries: either all of them, or
 * those matching a tree, token and optional property. A POST action saves one ConfigItem. Every
 * action works only against the global connection held by the shared ConnectionsManager, so
 * ConnectionsController's AttachGlobal must set it first. Until then the reads throw and the write
 * answers 400.
 */
using belnetor.Data;
using belnetor.Data.Configuration;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class ConfigurationsController : ControllerBase
{
    private readonly ConnectionsManager _connectionsManager;
    private readonly ILogger<ConfigurationsController> _logger;
    public ConfigurationsController(ILogger<ConfigurationsController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    [HttpGet]
    [Route("")]
    public IActionResult Get()
    {
        // The GET actions throw instead of returning an error result, so a missing global
        // connection surfaces as an exception escaping the action.
        if (_connectionsManager.GlobalConnection == null)
        {
            _logger.LogError("ConfigurationsController: 'Get'-request: Globale Verbindung wurde nicht gesetzt.");
            throw new ArgumentException("Globale Verbindung wurde nicht gesetzt.");
        }
        _logger.LogInformation("ConfigurationsController: 'Get'-request: Globale Verbindung wurde gesetzt.");
        return Ok(ConfigurationsData.Get(_connectionsManager.GlobalConnection.GetDbConnection()));
    }
    [HttpGet]
    [Route("{tree}/{token}/{property?}")]
    public IActionResult Get(string tree, string token, string property = "")
    {
        if (_connectionsManager.GlobalConnection == null)
        {
            _logger.LogError("ConfigurationsController: 'Get'-request: Globale Verbindung für Parameter {tree}:{token}:{property} wurde nicht gesetzt.", tree, token, property);
            throw new ArgumentException("Globale Verbindung wurde nicht gesetzt.");
        }
        _logger.LogInformation("ConfigurationsController: 'Get'-request: Globale Verbindung für Parameter {tree}:{token}:{property} wurde gesetzt.", tree, token, property);
        return Ok(ConfigurationsData.Get(_connectionsManager.GlobalConnection.GetDbConnection(),
                            tree,
                            token,
                            property));
    }

    [HttpPost]
    [Route("")]
    public IActionResult Post(ConfigItem item)
    {
        // The null check sits inside the try, so here a missing global connection, like any
        // failure in Save, becomes a 400 carrying the exception message.
        try
        {
            if (_connectionsManager.GlobalConnection == null)
            {
                _logger.LogError("ConfigurationsController: 'Post'-request: Globale Verbindung für Parameter {item} wurde nicht gesetzt.", item);
                throw new ArgumentException("Globale Verbindung wurde nicht gesetzt.");
            }
            ConfigurationsData.Save(_connectionsManager.GlobalConnection.GetDbConnection(), item);
            _logger.LogInformation("ConfigurationsController: 'Post'-request: {item}", item);
            return Ok();
        }
        catch (Exception e)
        {
            _logger.LogError("ConfigurationsController: 'Post': {ex}", e);
            return BadRequest(e.Message);
        }
    }
}
