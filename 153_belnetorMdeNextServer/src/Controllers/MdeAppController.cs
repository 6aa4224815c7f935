extern alias mdeapp;
using System.Text.Json;
using belnetor.Data;
using belnetor.Extensions.DataSync;
using mdeapp::belnetor.Mde.Next.Data;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

/// <summary>
/// Typed queries of the app (BaseData.Get / FaBelegProvider), called as "api/mdeapp/Get/{connName}": the
/// SyncRequest's TypeIdentifier ("assembly name, full type name") picks the item type in SyncItemsDefinition.
/// Left out of Swagger: its SyncRequest and DatabaseEngine share their names with belnetor.Data's.
/// </summary>
[ApiController]
[ApiExplorerSettings(IgnoreApi = true)]
[Route("api/[controller]")]
public class MdeAppController : ControllerBase
{
    private readonly ILogger<MdeAppController> _logger;
    private readonly ConnectionsManager _connectionsManager;

    public MdeAppController(ILogger<MdeAppController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    [Route("Get/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult Get(string connName, [FromBody] SyncRequest request)
    {
        _logger.LogInformation("MdeAppController: 'Get' Verbindung: '{connName}' Typ: '{type}'", connName, request.TypeIdentifier);

        var definition = SyncItemsDefinition.SyncItems.FirstOrDefault(d => $"{d.ItemType.Assembly.GetName().Name}, {d.ItemType.FullName}" == request.TypeIdentifier);
        if (definition == null)
            return BadRequest($"Unbekannter Typ '{request.TypeIdentifier}'.");

        // System.Text.Json hands the parameter values in as JsonElement; Dapper needs plain values.
        var prms = (request.RequestParameters ?? new()).ToDictionary(p => p.Key, p => Value(p.Value));
        var dbConn = _connectionsManager.GetDataConnection(connName).GetDbConnection();
        if (definition.SelectByClauseCallBack != null)
            return Ok(definition.SelectByClauseCallBack(dbConn, null, prms, request.Clause));

        // Otherwise the table of the item type, one "column = @column" per parameter, or the clause when given.
        var select = typeof(Extensions.Data.DapperIntegration).GetMethods().Single(m => m.Name == "SelectByClause" && m.GetParameters().Length == 4);
        return Ok(select.MakeGenericMethod(definition.ItemType).Invoke(null, new object?[] { dbConn, prms, null, request.Clause }));
    }

    private static object? Value(object? value) => value is not JsonElement e ? value : e.ValueKind switch
    {
        JsonValueKind.String => e.GetString(),
        JsonValueKind.Number => e.TryGetInt64(out var l) ? l : e.GetDecimal(),
        JsonValueKind.True => true,
        JsonValueKind.False => false,
        JsonValueKind.Array => e.EnumerateArray().Select(a => Value(a)).ToArray(),
        _ => null
    };
}
