/*
 * Provides two read-only GET endpoints keyed by connName, zaehllisteId and platzId, all three
 * taken from the route path. Both actions resolve the named data connection and open its database
 * connection. They then forward conn.ManId together with the two ids to IVBelegeData and return
 * its result with 200. Each action logs a failure's message and then rethrows it.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    public class IVBelegeController : ControllerBase
    {
        private readonly ILogger<IVBelegeController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public IVBelegeController(ILogger<IVBelegeController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }

        /// <summary>
        /// All three values are path segments. A non-integer id such as 'abc' cannot bind to the
        /// int parameter, so [ApiController] answers 400 before IVBelegeData is called.
        /// </summary>
        [Route("LagerplatzDefined/{connName}/{zaehllisteId}/{platzId}")]
        [AcceptVerbs("GET")]
        public IActionResult LagerplatzDefined(string connName, int zaehllisteId, int platzId)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                // The value from LagerplatzDefined is returned unchanged, so the client receives
                // whatever that method produces.
                var result = IVBelegeData.LagerplatzDefined(conBelnetor, null, conn.ManId, zaehllisteId, platzId);
                _logger.LogInformation("IVBelegeController: 'LagerplatzDefined' {zaehllisteId}:{platzId} ausgeführt.", zaehllisteId, platzId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                // Logging only ex.Message drops the stack trace here, but the rethrow keeps it on
                // the exception itself.
                _logger.LogError("IVBelegeController: 'LagerplatzDefined': {ex}", ex.Message);
                throw;
            }
        }

        [Route("PlatzPositionen/{connName}/{zaehllisteId}/{platzId}")]
        [AcceptVerbs("GET")]
        public IActionResult GetIVPlatzPositionen(string connName, int zaehllisteId, int platzId)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                var result = IVBelegeData.GetIVPlatzPositionen(conBelnetor, null, conn.ManId, zaehllisteId, platzId);
                _logger.LogInformation("IVBelegeController: 'GetIVPlatzPositionen' {zaehllisteId}:{platzId} ausgeführt.", zaehllisteId, platzId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("IVBelegeController: 'GetIVPlatzPositionen': {ex}", ex.Message);
                throw;
            }
        }
    }
}
