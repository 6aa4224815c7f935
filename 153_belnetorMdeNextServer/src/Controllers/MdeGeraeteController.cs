/*
 * Exposes MDE device data for a named connection. A GET lists used devices by MDE user and
 * Belegart, and two POSTs save a device item and refresh usage details. Each action resolves the
 * connection through ConnectionsManager and calls a static MdeGeraeteData method with its
 * DbConnection and null. The POST actions log failures by message and rethrow; the GET has no such
 * handler.
 */
using belnetor.Data;
using belnetor.MdeNext.Data;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class MdeGeraeteController : ControllerBase
{
    private readonly ILogger<MdeGeraeteController> _logger;
    private readonly ConnectionsManager _connectionsManager;

    public MdeGeraeteController(ILogger<MdeGeraeteController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    /// <summary>
    /// Both filters come from the query string and are passed unchanged to GetUsedMdeDevices.
    /// </summary>
    [Route("GetUsedMdeDevices/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetUsedMdeDevices(string connName, [FromQuery] string mdeUser, [FromQuery] string mdeBelegart)
    {
        _logger.LogInformation("MdeDataController: 'GetUsedMdeDevices' Verbindung: '{connName}' MDE-Benutzer: {mdeUser} MDE-Belegart: {mdeBelegart}", connName, mdeUser, mdeBelegart);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        var ret = MdeGeraeteData.GetUsedMdeDevices(conn.GetDbConnection(), null, mdeUser, mdeBelegart);

        return Ok(ret);
    }


    /// <summary>
    /// Success is logged only after Save returns, with the item passed as a structured log value.
    /// </summary>
    [Route("save/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult Save(string connName, [FromBody] MDEGeraeteItem item)
    {
        // The catch keeps only the message in the log, and throw; rethrows with the original stack
        // trace.
        try
        {
            DataConnection conn = _connectionsManager.GetDataConnection(connName);
            var dbConn = conn.GetDbConnection();
            MdeGeraeteData.Save(dbConn, null, item);
            _logger.LogInformation("MdeGeraeteController: 'Save' {item} ausgeführt.", item);
            return Ok();
        }
        catch (Exception ex)
        {
            _logger.LogError("MdeGeraeteController: 'Save' : {ex}", ex.Message);
            throw;
        }
    }
    
    /// <summary>
    /// machineId and appName are declared non-nullable. mdeUser and mdeBelegart may be left out of
    /// the query and then reach RefreshUsageDetails as null.
    /// </summary>
    [Route("refreshusagedetails/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult RefreshUsageDetails(string connName, [FromQuery] string machineId, [FromQuery] string appName, [FromQuery] string? mdeUser, [FromQuery] string? mdeBelegart)
    {
        try
        {
            DataConnection conn = _connectionsManager.GetDataConnection(connName);
            var dbConn = conn.GetDbConnection();
            MdeGeraeteData.RefreshUsageDetails(dbConn, null, machineId, appName, mdeUser, mdeBelegart);
            // The log entry covers machineId, appName and mdeUser but not mdeBelegart.
            _logger.LogInformation("MdeGeraeteController: 'RefreshUsageDetails' {machineId}:{appName}:{mdeUser} ausgeführt.", machineId, appName, mdeUser);
            return Ok();
        }
        catch (Exception ex)
        {
            _logger.LogError("MdeGeraeteController: 'RefreshUsageDetails' : {ex}", ex.Message);
            throw;
        }
    }

}
