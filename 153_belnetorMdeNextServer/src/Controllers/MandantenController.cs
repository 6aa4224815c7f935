/*
 * A single GET endpoint resolves the named data connection and returns MandantenData.Get for the
 * connection's ManId and an optional eigenschaft query value. Errors are logged by message and
 * rethrown.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    public class MandantenController : ControllerBase
    {
        private readonly ILogger<MandantenController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public MandantenController(ILogger<MandantenController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }

        [Route("{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Get(string connName, [FromQuery] int? eigenschaft)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                // A missing eigenschaft is replaced by 0. So GET api/Mandanten/x and GET
                // api/Mandanten/x?eigenschaft=0 reach MandantenData.Get with the same arguments.
                var result = MandantenData.Get(conBelnetor, null, conn.ManId, eigenschaft ?? 0);
                _logger.LogInformation("MandantenController: 'Get' ausgeführt.");
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("MandantenController: 'Get': {ex}", ex.Message);
                throw;
            }
        }
    }
}
