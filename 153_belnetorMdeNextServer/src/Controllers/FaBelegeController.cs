/*
 * Offers the FaBeleg endpoints against a named connection: reading one or several documents,
 * listing and searching them for an employee number, and saving MdeRueckMeldungen records. Every
 * action resolves the DataConnection by name from ConnectionsManager and opens its database
 * connection. It passes that connection to the data layer together with the DataConnection's ManId
 * and null. Failures are logged with their message and rethrown, so the caller sees the original
 * exception.
 */
using belnetor.Data;
using belnetor.MdeNext.Data;
using Microsoft.AspNetCore.Mvc;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class FaBelegeController : ControllerBase
{
    private readonly ILogger<FaBelegeController> _logger;
    private readonly ConnectionsManager _connectionsManager;

    public FaBelegeController(ILogger<FaBelegeController> logger, ConnectionsManager connectionManager)
    {
        _logger = logger;
        _connectionsManager = connectionManager;
    }
    [Route("GetFaBeleg4Zeit/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetFaBeleg4Zeit(string connName, [FromQuery] int belId, [FromQuery] string mitarbeiterNummer)
    {
        try
        {
            // GetDataConnection is used because the DataConnection supplies both the database
            // connection and ManId, which is passed along with the query.
            var connection = this._connectionsManager.GetDataConnection(connName);
            var conn = connection.GetDbConnection();
            var data = FaBelegData.GetFaBeleg4Zeit(conn, null, connection.ManId, belId, mitarbeiterNummer);
            this._logger.LogInformation("FaBelegeController: 'GetFaBeleg4Zeit' Get-request {belId}:{mitarbeiterNummer} ausgeführt.", belId, mitarbeiterNummer);
            return Ok(data);
        }
        catch (Exception ex)
        {
            this._logger.LogError("FaBelegeController: 'GetFaBeleg4Zeit' : {ex}", ex.Message);
            throw;
        }
    }
    [Route("GetFaBelegeZeits/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetFaBelegeZeits(string connName, [FromQuery] string mitarbeiterNummer, [FromQuery] string search = "")
    {
        try
        {
            var connection = this._connectionsManager.GetDataConnection(connName);
            var conn = connection.GetDbConnection();
            var data = FaBelegData.GetFaBelegeZeits(conn, null, connection.ManId, mitarbeiterNummer, search);
            this._logger.LogInformation("FaBelegeController: 'InsertFaBelegeZeits' {mitarbeiterNummer} ausgeführt.", mitarbeiterNummer);
            return Ok(data);
        }
        catch (Exception ex)
        {
            this._logger.LogError("FaBelegeController: 'GetFaBelegeZeits' : {ex}", ex.Message);
            throw;
        }
    }
    [Route("searchFaBelegeZeits/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult SearchFaBelegeZeits(string connName, [FromQuery] string mitarbeiterNummer, [FromQuery] SearchParameters searchPrms)
    {
        try
        {
            var connection = this._connectionsManager.GetDataConnection(connName);
            var conn = connection.GetDbConnection();
            var data = FaBelegData.Search(conn, null, connection.ManId, mitarbeiterNummer, searchPrms);
            this._logger.LogInformation("FaBelegeController: 'SearchFaBelegeZeits' {mitarbeiterNummer} ausgeführt.", mitarbeiterNummer);
            return Ok(data);
        }
        catch (Exception ex)
        {
            this._logger.LogError("FaBelegeController: 'SearchFaBelegeZeits' : {ex}", ex.Message);
            throw;
        }
    }
    [Route("mdeRueckmeldungen/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult InsertFaBelegeZeits(string connName, [FromBody] MdeRueckMeldungenItem rm)
    {
        try
        {
            var connection = this._connectionsManager.GetDataConnection(connName);
            var conn = connection.GetDbConnection();
            // A MdeRueckMeldungID of 0 marks a new record, which receives an ID from
            // DateTime.Now.ToLongStamp() and is inserted. Any other ID updates the existing row.
            if (rm.MdeRueckMeldungID == 0)
            {
                rm.MdeRueckMeldungID = DateTime.Now.ToLongStamp();
                conn.Insert(null, rm);
            }
            else
            {
                conn.Update(null, rm);
                // When IsMultiplePauseStart is set on an update, a follow-up record is inserted
                // with a new ID. It copies the updated record's identifying fields, and its start
                // and its pause start are both the updated record's DatumZeitEnde.
                if (rm.IsMultiplePauseStart)
                {
                    var item = new MdeRueckMeldungenItem
                    {
                        // Mandant
                        Mandant = rm.Mandant,
                        Typ = rm.Typ,
                        Mitarbeiternummer = rm.Mitarbeiternummer,
                        IstRuesten = rm.IstRuesten,
                        ReferenzBelID = rm.ReferenzBelID,
                        ReferenzBelPosID = rm.ReferenzBelPosID,
                        Arbeitsplatznummer = rm.Arbeitsplatznummer,
                        MachineID = rm.MachineID,
                        Stillstandnummer = rm.Stillstandnummer,
                        MdeErfasserStart = rm.MdeErfasserStart,

                        // Werte
                        DatumZeitStart = rm.DatumZeitEnde,
                        PauseStart = rm.DatumZeitEnde,
                        MdeRueckMeldungID = DateTime.Now.ToLongStamp()
                    };
                    conn.Insert(null, item);
                    // The response then carries the new follow-up record instead of the updated
                    // one, so the client continues with the new ID.
                    rm = item;
                }
            }
            this._logger.LogInformation("FaBelegeController: 'InsertFaBelegeZeits' {rm} ausgeführt.", rm);
            return Ok(rm);
        }
        catch (Exception ex)
        {
            // Only ex.Message is logged, so this entry has no stack trace; throw; rethrows with
            // the original stack intact.
            this._logger.LogError("FaBelegeController: 'InsertFaBelegeZeits' : {ex}", ex.Message);
            throw;
        }
    }
    [Route("getfabelege/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult InitRueckmeldungen(string connName, [FromBody] int[] faBelege)
    {
        try
        {
            var connection = this._connectionsManager.GetDataConnection(connName);
            var conn = connection.GetDbConnection();
            var data = FaBelegData.Get(conn, null, connection.ManId, faBelege);
            this._logger.LogInformation("FaBelegeController: 'InitRueckmeldungen' ausgeführt.");
            return Ok(data);
        }
        catch (Exception ex)
        {
            this._logger.LogError("FaBelegeController: 'InitRueckmeldungen' : {ex}", ex.Message);
            throw;
        }
    }
    [Route("getall/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult Get(string connName)
    {
        try
        {
            var connection = this._connectionsManager.GetDataConnection(connName);
            var conn = connection.GetDbConnection();
            var data = FaBelegData.Get(conn, null, connection.ManId);
            this._logger.LogInformation("FaBelegeController: 'Get'-request ausgeführt.");
            return Ok(data);
        }
        catch (Exception ex)
        {
            this._logger.LogError("FaBelegeController: 'Get'-request : {ex}", ex.Message);
            throw;
        }
    }
    [Route("{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult Get(string connName, [FromQuery] int belId)
    {
        try
        {
            var connection = this._connectionsManager.GetDataConnection(connName);
            var conn = connection.GetDbConnection();
            this._logger.LogInformation("FaBelegeController: 'Get'-request für Parameter: {belId} ausgeführt.", belId);
            return Ok(FaBelegData.Get(conn, null, connection.ManId, belId));
        }
        catch (Exception ex)
        {
            this._logger.LogError("FaBelegeController: 'Get'-request {belId} : {ex}", belId, ex.Message);
            throw;
        }
    }
}
