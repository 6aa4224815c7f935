/*
 * Serves stock queries for an artikel and auspraegungId, optionally narrowed by platzId and one
 * more filter. Get and GetPaletten call ArtikelBestandData.GetBestand with identical arguments
 * except the final boolean, which is false for Get and true for GetPaletten. GetChargenBestand
 * goes to ChargeBestandData.GetBestandChargen instead, with status in place of mengeart. Every
 * action resolves the named data connection first and logs an error's message before rethrowing
 * it.
 */
using Microsoft.AspNetCore.Mvc;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    public class LagerbestandController : ControllerBase
    {
        private readonly ILogger<LagerbestandController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public LagerbestandController(ILogger<LagerbestandController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }

        [Route("get/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Get(string connName, [FromQuery] string artikel, [FromQuery] int auspraegungId, [FromQuery] int platzId = 0, [FromQuery] short? mengeart = null, [FromQuery] string arbeitsplatz = "")
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                // auspraegungId is a non-nullable int without a default, so if the query omits it,
                // model binding leaves it at 0 and 0 is what GetBestand receives.
                var result = ArtikelBestandData.GetBestand(conBelnetor, null, conn.ManId, artikel, auspraegungId, platzId, mengeart, false);
                _logger.LogInformation("LagerbestandController: 'Get'-request für Parameter {artikel}:{auspraegungId}:{platzId}:{mengeart} ausgeführt.", artikel, auspraegungId, platzId, mengeart);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("LagerbestandController: 'Get': {ex}", ex.Message);
                throw;
            }
        }

        [Route("getpaletten/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetPaletten(string connName, [FromQuery] string artikel, [FromQuery] int auspraegungId, [FromQuery] int platzId = 0, [FromQuery] short? mengeart = null)
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                var result = ArtikelBestandData.GetBestand(conBelnetor, null, conn.ManId, artikel, auspraegungId, platzId, mengeart, true);
                _logger.LogInformation("LagerbestandController: 'GetPaletten' für Parameter {artikel}:{auspraegungId}:{platzId}:{mengeart} ausgeführt.", artikel, auspraegungId, platzId, mengeart);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("LagerbestandController: 'GetPaletten': {ex}", ex.Message);
                throw;
            }
        }

        [Route("chargenbestand/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetChargenBestand(string connName, [FromQuery] string artikel, [FromQuery] int auspraegungId, [FromQuery] int platzId = 0, [FromQuery] short? status = null, [FromQuery] string arbeitsplatz = "")
        {
            try
            {
                var conn = _connectionsManager.GetDataConnection(connName);
                var conBelnetor = conn.GetDbConnection();
                // Unlike the two GetBestand calls, this call passes no boolean flag.
                var result = ChargeBestandData.GetBestandChargen(conBelnetor, null, conn.ManId, artikel, auspraegungId, platzId, status);
                _logger.LogInformation("LagerbestandController: 'GetChargenBestand' für Parameter {artikel}:{auspraegungId}:{platzId}:{status} ausgeführt.", artikel, auspraegungId, platzId, status);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("LagerbestandController: 'GetChargenBestand': {ex}", ex.Message);
                throw;
            }
        }
    }
}
