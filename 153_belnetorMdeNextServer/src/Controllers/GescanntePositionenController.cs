/*
 * Exposes HTTP endpoints for scanned positions: reading them for a versandeinheit and belegjahr,
 * inserting a batch, deleting a batch, deleting by a single item and clearing by a single item.
 * Each action looks up a data connection in ConnectionsManager by the connName route segment, gets
 * a database connection from it, and hands the request data to a static GescanntePositionenData
 * method with null as the second argument. Only GetForVersandeinheit also passes conn.ManId and
 * returns data, while the write actions return an empty 200. Each action logs an error's message
 * and then rethrows it.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    /// <summary>
    /// [ApiController] makes a body or query value that cannot be bound produce an automatic 400
    /// before the action runs, and with the class-level route every action lives under
    /// api/GescanntePositionen/.
    /// </summary>
    [ApiController]
    [Route("api/[controller]")]
    public class GescanntePositionenController : ControllerBase
    {
        private readonly ILogger<GescanntePositionenController> _logger;
        /// <summary>
        /// Supplied through the constructor and used by every action to turn a connName into a data
        /// connection.
        /// </summary>
        private readonly ConnectionsManager _connectionsManager;

        public GescanntePositionenController(ILogger<GescanntePositionenController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }

        /// <summary>
        /// Served at GET
        /// api/GescanntePositionen/getForVersandeinheit/{connName}?versandeinheit=..&amp;belegjahr=..;
        /// a belegjahr of 40000 does not fit a short, so binding fails and the 400 is returned
        /// without reaching the data layer.
        /// </summary>
        [Route("getForVersandeinheit/{connName}")]
        [AcceptVerbs("get")]
        public IActionResult GetForVersandeinheit(string connName, [FromQuery] long versandeinheit, [FromQuery] short belegjahr)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                // Whatever GescanntePositionenData.Get returns is serialized unchanged in the
                // response.
                var result = GescanntePositionenData.Get(conBelnetor, null, conn.ManId, versandeinheit, belegjahr);
                _logger.LogInformation("GescannteController: 'GetForVersandeinheit' {versandeinheit}:{belegjahr} ausgeführt.", versandeinheit, belegjahr);
                return Ok(result);
            }
            catch (Exception ex)
            {
                // Only the message goes to the log. The bare throw rethrows the original exception
                // with its stack trace intact, so the framework's error handling decides the
                // response.
                _logger.LogError("GescannteController: 'GetForVersandeinheit' : {ex}", ex.Message);
                throw;
            }
        }

        /// <summary>
        /// The request body is bound to the item collection, so the whole batch reaches Save in a
        /// single call.
        /// </summary>
        [Route("insert/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult Insert(string connName, [FromBody] IEnumerable<GescanntePositionItem> positionen)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                GescanntePositionenData.Save(conBelnetor, null, positionen);
                _logger.LogInformation("GescannteController: 'Insert' {positionen} ausgeführt.", positionen);
                return Ok();
            }
            catch (Exception ex)
            {
                _logger.LogError("GescannteController: 'Insert' : {ex}", ex.Message);
                throw;
            }
        }

        [Route("deletePositionen/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult DeletePositionen(string connName, [FromBody] IEnumerable<GescanntePositionItem> positionen)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                GescanntePositionenData.DeletePositions(conBelnetor, null, positionen);
                _logger.LogInformation("GescannteController: 'DeletePositionen' {positionen} ausgeführt.", positionen);
                return Ok();
            }
            catch (Exception ex)
            {
                _logger.LogError("GescannteController: 'DeletePositionen' : {ex}", ex.Message);
                throw;
            }
        }

        /// <summary>
        /// DeleteBeleg and ClearUnreferenced take one item instead of a collection, pass it through
        /// unchanged, and return an empty 200 once the data call completes without throwing.
        /// </summary>
        [Route("deletebeleg/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult DeleteBeleg(string connName, [FromBody] GescanntePositionItem item)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                GescanntePositionenData.DeleteBeleg(conBelnetor, null, item);
                _logger.LogInformation("GescannteController: 'DeleteBeleg' {item} ausgeführt.", item);
                return Ok();
            }
            catch (Exception ex)
            {
                _logger.LogError("GescannteController: 'DeleteBeleg' : {ex}", ex.Message);
                throw;
            }
        }

        [Route("clear/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult ClearUnreferenced(string connName, [FromBody] GescanntePositionItem item)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                GescanntePositionenData.ClearUnreferenced(conBelnetor, null, item);
                _logger.LogInformation("GescannteController: 'ClearUnreferenced' {item} ausgeführt.", item);
                return Ok();
            }
            catch (Exception ex)
            {
                _logger.LogError("GescannteController: 'ClearUnreferenced' : {ex}", ex.Message);
                throw;
            }
        }
    }
}
