/*
 * Answers GET requests under api/Chargen that read data for a batch of an article. Each action
 * identifies the batch by artikelnummer, auspraegungId and chargenummer from the query string. It
 * resolves the named connection through ConnectionsManager and adds that connection's ManId before
 * calling ChargeData or ChargeBestandData. Results are returned with 200 without further
 * processing, and exceptions are logged by message and rethrown.
 */
using System;
using System.Linq;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    public class ChargenController : ControllerBase
    {
        private readonly ILogger<ChargenController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public ChargenController(ILogger<ChargenController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }
    
        /// <summary>
        /// For example GET
        /// api/Chargen/get/main?artikelnummer=4711&amp;auspraegungId=0&amp;chargenummer=A1 reads
        /// batch A1 of article 4711 on the connection named main.
        /// </summary>
        [Route("get/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetCharge(string connName, [FromQuery] string artikelnummer, [FromQuery] int auspraegungId, [FromQuery] string chargenummer)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                var result = ChargeData.Get(conn, null, connection.ManId, artikelnummer, auspraegungId, chargenummer);
                _logger.LogInformation("ChargenController: 'GetCharge' für Parameter: {artikelnummer}:{auspraegungId}:{chargenummer}", artikelnummer, auspraegungId, chargenummer);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ChargenController: 'GetCharge': {ex}", ex.Message);
                throw;
            }
        }

        [Route("chargenbestand/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetChargeBestand(string connName, [FromQuery] int platzId, [FromQuery] string artikelnummer, [FromQuery] int auspraegungId, [FromQuery] string chargenummer)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // The single chargenummer is wrapped in a one-element array because
                // GetChargeBestand takes several batch numbers; FirstOrDefault keeps the first
                // stock row, or null when there is none, which reaches the client as 204 No
                // Content.
                var result = ChargeBestandData.GetChargeBestand(conn, null, 
                    connection.ManId, 
                    platzId, 
                    artikelnummer, 
                    auspraegungId, 
                    new string[] { chargenummer }).FirstOrDefault();

                _logger.LogInformation("ChargenController: 'GetChargeBestand' für Parameter: {platzId}:{artikelnummer}:{auspraegungId}:{chargenummer}", platzId, artikelnummer, auspraegungId, chargenummer);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ChargenController: 'GetChargeBestand': {ex}", ex.Message);
                throw;
            }
        }

        [Route("sperrgrund/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetChargeSperrgrund(string connName, [FromQuery] string artikelnummer, [FromQuery] int auspraegungId, [FromQuery] string chargenummer)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // Uses the same three keys as GetCharge, but returns the separate result of
                // GetChargeSperrgrund unchanged.
                var result = ChargeData.GetChargeSperrgrund(conn, null, connection.ManId, artikelnummer, auspraegungId, chargenummer);
                _logger.LogInformation("ChargenController: 'GetChargeSperrgrund' für Parameter: {artikelnummer}:{auspraegungId}:{chargenummer}", artikelnummer, auspraegungId, chargenummer);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ChargenController: 'GetChargeSperrgrund': {ex}", ex.Message);
                throw;
            }
        }
    }
}
