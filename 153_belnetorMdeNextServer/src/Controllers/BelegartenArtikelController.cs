/*
 * Provides a single GET at api/BelegartenArtikel/{connName} that reads MdeBelegartenArtikelData
 * for the connection's ManId and the kennzeichen query value and returns the result unchanged. The
 * connection is resolved by name through the injected ConnectionsManager, and errors are logged by
 * message and rethrown.
 */
using System;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    public class BelegartenArtikelController : ControllerBase
    {
        private readonly ILogger<BelegartenArtikelController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public BelegartenArtikelController(ILogger<BelegartenArtikelController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }
    
        [Route("{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Search(string connName, [FromQuery] string kennzeichen)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                var result = MdeBelegartenArtikelData.Get(conn, null, connection.ManId, kennzeichen);
                // The information entry carries no parameters, so the kennzeichen searched for is
                // not recorded in the log.
                _logger.LogInformation("BelegartenArtikelController: 'Search' ausgeführt.");
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("BelegartenArtikelController: 'Search': {ex}", ex.Message);
                throw;
            }
        }
    }
}
