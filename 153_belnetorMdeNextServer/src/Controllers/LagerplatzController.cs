/*
 * Offers lookups of storage places: one place by platzId, a general search, a search scoped to a
 * zaehllisteId, and a stock query for an artikel on a place. Each action resolves the named data
 * connection and opens its database connection. It then forwards conn.ManId plus the request
 * values to a static LagerplatzData method and returns the result with 200. No action logs on
 * success, and errors are logged with the exception object and rethrown.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    public class LagerplatzController : ControllerBase
    {
        private readonly ILogger<LagerplatzController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public LagerplatzController(ILogger<LagerplatzController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }

        [Route("{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Get(string connName, [FromQuery] int platzId)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                var result = LagerplatzData.Get(conBelnetor, null, conn.ManId, platzId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                // Passing the exception as the first argument records its type and stack trace in
                // the log, unlike the other controllers, which log only the message.
                _logger.LogError(ex, ex.Message);
                throw;
            }
        }

        [Route("search/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Search(string connName, [FromQuery] SearchParameters searchPrms)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                var result = LagerplatzData.Search(conBelnetor, null, conn.ManId, searchPrms);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, ex.Message);
                throw;
            }
        }

        /// <summary>
        /// zaehllisteId comes from the path, while the other criteria come from the query as in
        /// Search.
        /// </summary>
        [Route("search/inventur/{connName}/{zaehllisteId}")]
        [AcceptVerbs("GET")]
        public IActionResult SearchInventur(string connName, int zaehllisteId, [FromQuery] SearchParameters searchPrms)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                var result = LagerplatzData.SearchInventur(conBelnetor, null, conn.ManId, zaehllisteId, searchPrms);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, ex.Message);
                throw;
            }
        }

        /// <summary>
        /// This second Search overload compiles because its parameter list differs, and the
        /// getbestand path keeps it apart from the other Search. Note that GetLagerBestand takes
        /// platzId before artikel, whereas ArtikelBestandData.GetBestand takes artikel first.
        /// </summary>
        [Route("getbestand/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Search(string connName, [FromQuery] int platzId, [FromQuery] string artikel, [FromQuery] int auspraegungId, [FromQuery] string arbeitsplatz = "")
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                var result = LagerplatzData.GetLagerBestand(conBelnetor, null, conn.ManId, platzId, artikel, auspraegungId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, ex.Message);
                throw;
            }
        }
    }
}
