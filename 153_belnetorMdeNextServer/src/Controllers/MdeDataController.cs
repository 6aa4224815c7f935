/*
 * Exposes HTTP endpoints that read and write MDE Beleg records against a named data connection.
 * Each action looks up connName through the injected ConnectionsManager and takes that
 * connection's DbConnection. It passes this, with null and often the connection's ManId, to a
 * static method of MdeBelegeListData or MdeBelegeData. It then returns 200, with the result or
 * with no body. SaveBeleg does extra work first: it logs counts of the nested positions and
 * references, and it appends a compatibility warning to the Beleg when the server and device
 * versions differ in their second segment.
 */
using belnetor.Data;
using belnetor.MdeNext.Data;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class MdeDataController : ControllerBase
{
    private readonly ILogger<MdeDataController> _logger;
    /// <summary>
    /// Shared source of DataConnection objects, looked up by the connName route value in every
    /// action.
    /// </summary>
    private readonly ConnectionsManager _connectionsManager;
    
    public MdeDataController(ILogger<MdeDataController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }

    /// <summary>
    /// mdeBelegKennzeichen and user come from the query string. If standort is left out, it reaches
    /// GetSollBelegeHeaders as null.
    /// </summary>
    [Route("SollBelege/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetSollBelege(
        string connName, 
        [FromQuery] string mdeBelegKennzeichen,
        [FromQuery] String user, 
        [FromQuery] string? standort=null)
    {
        _logger.LogInformation("MdeDataController: 'GetSollBelege' Verbindung: '{connName}' Kennzeichen: '{mdeBelegKennzeichen}'", connName, mdeBelegKennzeichen);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        var ret = MdeBelegeListData.GetSollBelegeHeaders(conn.GetDbConnection(), null, conn.ManId, mdeBelegKennzeichen, user, standort);

        return Ok(ret);
    }
    
    /// <summary>
    /// Repeated query keys bind into mdeBelegarten, so ?mdeBelegarten=A&amp;mdeBelegarten=B gives
    /// two entries. The whole array goes to the count query together with user and standort.
    /// </summary>
    [Route("SollBelegeAnzahl/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetSollBelegeAnzahl(
        string connName, 
        [FromQuery] string[] mdeBelegarten,
        [FromQuery] String user, 
        [FromQuery] string? standort=null)
    {
        _logger.LogInformation("MdeDataController: 'SollBelegeAnzahl' Verbindung: '{connName}' Kennzeichen: '{mdeBelegarten}'", connName, mdeBelegarten);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        var ret = MdeBelegeListData.GetSollBelegeHeadersAnzahl(conn.GetDbConnection(), null, conn.ManId, mdeBelegarten, user, standort);

        return Ok(ret);
    }

    /// <summary>
    /// Filters only by user and the connection's ManId, with no Kennzeichen or standort.
    /// </summary>
    [Route("erfasstebelege/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetErfassteBelege(string connName, [FromQuery] String user)
    {
        _logger.LogInformation("MdeDataController: 'GetErfassteBelege' Verbindung: '{connName}' BenutzerName: '{user}'", connName, user);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        var ret = MdeBelegeListData.GetErfassteBelegeHeaders(conn.GetDbConnection(), null, conn.ManId, user);

        return Ok(ret);
    }


    /// <summary>
    /// Takes no user parameter, unlike the Soll lists. standort is optional and is passed on as
    /// null when absent.
    /// </summary>
    [Route("GetIVBelege/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetIVBelege(string connName, [FromQuery] string mdeBelegKennzeichen, [FromQuery] string? standort=null)
    {
        _logger.LogInformation("MdeDataController: 'GetIVBelege' Verbindung: '{connName}' ", connName);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        var ret = MdeBelegeListData.GetIVBelegeHeaders(conn.GetDbConnection(), null, conn.ManId, mdeBelegKennzeichen, standort);

        return Ok(ret);
    }

    /// <summary>
    /// Loads one full Beleg through MdeBelegeData.Get. It is identified by mdeBelId together with
    /// the sessionId and machineId from the query, the same trio that ClearError takes.
    /// </summary>
    [Route("GetSollBeleg/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetSollBeleg(string connName, [FromQuery] int sessionId, [FromQuery] string machineId, [FromQuery] long mdeBelId)
    {
        _logger.LogInformation("MdeDataController: 'GetSollBeleg' Verbindung: '{connName}' Id: '{mdeBelId}'", connName, mdeBelId);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        var ret = MdeBelegeData.Get(conn.GetDbConnection(), null, conn.ManId, sessionId, machineId, mdeBelId);

        return Ok(ret);
    }

    /// <summary>
    /// mode and sperrMode bind from the query as enum values and the Beleg binds from the JSON
    /// body. Both modes go unchanged to MdeBelegeData.Save.
    /// </summary>
    [Route("savebeleg/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult SaveBeleg(string connName, [FromQuery] SollBelegUpdateMode mode, [FromQuery] SollBelegSperrMode sperrMode, [FromBody] MdeBeleg beleg)
    {
        _logger.LogInformation("MdeDataController: 'SaveBeleg' Verbindung: '{connName}'.", connName);

        _logger.LogInformation($"MdeDataController: 'SaveBeleg' Belegdetails: MdeBelID: {{MdeBelID}}; Positionen: {{AnzPos}}", beleg.MdeBelID, beleg.Positionen.Count);

        // The SelectMany queries are lazy, so each Count() below walks the positions again. These
        // counts feed only the log entries.
        var referenzen = beleg.Positionen.SelectMany(c => c.Referenzen);
        _logger.LogInformation($"MdeDataController: 'SaveBeleg' Pos.-Details: MdeBelID: {{MdeBelID}}; Referenzen: {{AnzReferenzen}}", beleg.MdeBelID, referenzen.Count());

        var chargen = referenzen.SelectMany(c => c.Chargen);
        var seriennummern = referenzen.SelectMany(c => c.Serien);
        var paletten = referenzen.SelectMany(c => c.Paletten);
        var colli = referenzen.SelectMany(c => c.Collies);
        _logger.LogInformation($"MdeDataController: 'SaveBeleg' Pos.-Details: MdeBelID: {{MdeBelID}}; Chargen: {{AnzChargen}}; Seriennummern: {{AnzSerienNummern}}; Versandeinheiten: {{AnzPaletten}}; Collies: {{AnzCollies}}", beleg.MdeBelID, chargen.Count(), seriennummern.Count(), paletten.Count(), colli.Count());

        // A missing version falls back to 'unbekannt', which splits into a single segment, so the
        // comparison below is skipped.
        var currentVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version?.ToString() ?? "unbekannt";
        var currentVersionSegments = currentVersion.Split('.');
        var gerateVersion = beleg.MdeGeraeteVersion?.ToString() ?? "unbekannt";
        var gerateVersionSegments = gerateVersion.Split('.');

        if (currentVersionSegments.Length >= 3 &&
            gerateVersionSegments.Length >= 3 &&
            currentVersionSegments[1] != gerateVersionSegments[1])
        {
            _logger.LogWarning("MdeDataController: 'SaveBeleg' Verbindungswarnung: '{connName}'. Server-Version: '{serverVersion}', Gerät {MachineID} (Version: '{gerateVersion}')", 
                connName, currentVersionSegments, beleg.MachineID, gerateVersionSegments);

            // Any warnings the device already sent come first, so the version message is appended
            // to them rather than replacing them.
            var warningParts = new List<string>();
            
            if (!string.IsNullOrWhiteSpace(beleg.MdeWarnungen))
            {
                warningParts.Add(beleg.MdeWarnungen ?? "");
            }

            warningParts.Add($"Die Server-Version {currentVersionSegments[0]}.{currentVersionSegments[1]} ist nicht mit der Geräte-Version {gerateVersionSegments[0]}.{gerateVersionSegments[1]} kompatibel. " +
                $"Bitte aktualisieren Sie die Software auf die gleiche Setup-Version.");

            // Blank parts are dropped and the rest joined with newlines. The Beleg therefore
            // carries the earlier warnings followed by the version message.
            beleg.MdeWarnungen = string.Join(Environment.NewLine, warningParts.Where(c => !string.IsNullOrWhiteSpace(c)));
        }

        // Save runs after the warning has been merged, so it stores the changed MdeWarnungen
        // together with the Beleg.
        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        MdeBelegeData.Save(conn.GetDbConnection(), null, beleg, mode, sperrMode);

        return Ok();
    }

    /// <summary>
    /// Hands the whole body collection to UpsertPositions in one call and returns 200 with no body.
    /// </summary>
    [Route("savebelegposition/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult SaveBelegPosition(string connName, [FromBody] IEnumerable<MdeBelegPosition> mdePosns)
    {
        _logger.LogInformation("MdeDataController: 'SaveBelegPosition' Verbindung: '{connName}'.", connName);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        MdeBelegeData.UpsertPositions(conn.GetDbConnection(), null, mdePosns);
        
        return Ok();
    }

    /// <summary>
    /// Posts positions in the body rather than ids; the collection goes as a whole to
    /// DeletePositions.
    /// </summary>
    [Route("deletebelegposition/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult DeleteBelegPosition(string connName, [FromBody] IEnumerable<MdeBelegPosition> mdePosns)
    {
        _logger.LogInformation("MdeDataController: 'DeleteBelegPosition' Verbindung: '{connName}'.", connName);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        MdeBelegeData.DeletePositions(conn.GetDbConnection(), null, mdePosns);
        
        return Ok();
    }

    /// <summary>
    /// Reachable under the controller prefix and also at api/clearerror/{connName}, because a route
    /// starting with '~' ignores the controller's route prefix.
    /// </summary>
    [Route("clearerror/{connName}")]
    [Route("~/api/clearerror/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult ClearError(string connName, [FromQuery] int sessionId, [FromQuery] string machineId, [FromQuery] long mdeBelId)
    {
        _logger.LogInformation("MdeDataController: 'ClearError' Verbindung: '{connName}' Id: '{mdeBelId}'.", connName, mdeBelId);

        DataConnection conn = _connectionsManager.GetDataConnection(connName);
        MdeBelegeData.ClearError(conn.GetDbConnection(), null, conn.ManId, sessionId, machineId, mdeBelId);

        return Ok();
    }
}
