/*
 * A single GET endpoint returns everything LadungstraegerData.Get yields for the connection's
 * ManId. It has no filter parameters, so the only input is the connName route segment that selects
 * the data connection.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    public class LadungstraegerController : ControllerBase
    {
        private readonly ILogger<LadungstraegerController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public LadungstraegerController(ILogger<LadungstraegerController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }

        /// <summary>
        /// The route is just {connName}, so this action answers GET api/Ladungstraeger/{name}.
        /// Although it is named Search, it takes no search criteria.
        /// </summary>
        [Route("{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Search(string connName)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                var result = LadungstraegerData.Get(conBelnetor, null, conn.ManId);
                _logger.LogInformation("LadungstraegerController: 'Search' ausgeführt.");
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("LadungstraegerController: 'Search': {ex}", ex.Message);
                throw;
            }
        }
    }
}
