/*
 * Serves HTTP endpoints under api/Artikel that read article-related data, and one that writes an
 * article memo, through the static ArtikelData, ArtikelBestandData, ArtikelLieferantData and
 * ArtikelKundenRestlaufzeitData helpers. Each action that reaches a data helper follows the same
 * path. The {connName} route segment selects a connection from the injected ConnectionsManager.
 * Its GetDbConnection result and ManId go, with null as the second argument, into one data call,
 * and the result is wrapped in a 200 response. Failures are logged by message and rethrown, so
 * ASP.NET Core's exception handling decides the error response.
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
    public class ArtikelController : ControllerBase
    {
        private readonly ILogger<ArtikelController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        /// <summary>
        /// Both dependencies arrive through dependency injection and the controller keeps no other
        /// state, so each request works only with what GetDataConnection returns for its own
        /// connName.
        /// </summary>
        public ArtikelController(ILogger<ArtikelController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }
    
        /// <summary>
        /// Appended to the controller route this answers GET api/Artikel/{connName}?artikel=...;
        /// for example api/Artikel/main?artikel=4711 looks up article 4711 on the connection named
        /// main.
        /// </summary>
        [Route("{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Get(string connName, [FromQuery] string artikel)
        {
            try
            {                
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();
                
                // The single article number is wrapped in a one-element array because
                // ArtikelData.Get takes several numbers; FirstOrDefault keeps the first row, or
                // null when nothing matches, which ASP.NET Core's default output formatters send
                // as 204 No Content.
                var result = ArtikelData.Get(conn, null, connection.ManId, new string[] { artikel }).FirstOrDefault();
                // The information entry is written only after the data call has returned, so a
                // request that fails leaves just the error entry below; the other actions keep the
                // same order.
                _logger.LogInformation("ArtikelController: 'Artikel' Get-request {artikel}", artikel);
                return Ok(result);
            }
            catch (Exception ex)
            {
                // Only ex.Message goes into this entry; the bare throw rethrows the same exception
                // object with its original stack trace rather than starting a new one.
                _logger.LogError("ArtikelController: 'Artikel': {ex}", ex.Message);
                throw;
            }
        }

        /// <summary>
        /// All three values come from the path; platzId must parse as int and mengeart as short
        /// (-32768 to 32767), otherwise model binding fails and [ApiController] answers 400 before
        /// the method runs, so .../LagerplatzBestand/main/12/70000 is rejected.
        /// </summary>
        [Route("LagerplatzBestand/{connName}/{platzId}/{mengeart}")]
        [AcceptVerbs("GET")]
        public IActionResult LagerplatzBestand(string connName, int platzId, short mengeart)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // The whole result of GetLagerplatzBestand is returned as is, unlike Get, which
                // keeps only one element.
                var result = ArtikelBestandData.GetLagerplatzBestand(conn, null, connection.ManId, platzId, mengeart);
                _logger.LogInformation("ArtikelController: 'Lagerplatzbestand' {platzId}:{mengeart}", platzId, mengeart);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'Lagerplatzbestand': {ex}", ex.Message);
                throw;
            }
        }

        [Route("ArtikelLagerplatzBestand/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult ArtikelLagerplatzBestand(string connName, [FromQuery] int platzId, [FromQuery] string artikel, [FromQuery] int auspraegungId, [FromQuery] short? mengeart = null, [FromQuery] string arbeitsplatz = "")
        {
            try
            {                
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();
                
                var result = ArtikelBestandData.GetArtikelLagerplatzBestand(conn, null, connection.ManId, platzId, artikel, auspraegungId, mengeart);
                _logger.LogInformation("ArtikelController: 'ArtikelLagerplatzBestand'  {platzId}:{artikel}:{auspraegungId}:{mengeart}", platzId, artikel, auspraegungId, mengeart);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'ArtikelLagerplatzBestand': {ex}", ex.Message);
                throw;
            }
        }

        [Route("search/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult Search(string connName, [FromQuery] SearchParameters searchPrms)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                var result = ArtikelData.Search(conn, null, connection.ManId, searchPrms);
                _logger.LogInformation("ArtikelController: 'Search' für Parameter: {searchPrms}", searchPrms);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'Search': {ex}", ex.Message);
                throw;
            }
        }

        [Route("splitArtikel/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetSplitArtikeln(string connName, [FromQuery] string artikel, [FromQuery] int auspraegungId)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // Like the load-carrier and picture endpoints below, this one identifies the
                // article by the pair artikel and auspraegungId and returns whatever the data call
                // yields without filtering.
                var result = ArtikelData.GetSplitArtikeln(conn, null, connection.ManId, artikel, auspraegungId);
                _logger.LogInformation("ArtikelController: 'GetSplitArtikeln' {artikel}:{auspraegungId}", artikel, auspraegungId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'GetSplitArtikeln': {ex}", ex.Message);
                throw;
            }
        }

        [Route("artikellieferant/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetArtikelLieferantItem(string connName, [FromQuery] string kto, [FromQuery] string artikel, [FromQuery] int auspraegungId)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // kto, artikel and auspraegungId are forwarded in that order after the ManId, and
                // the complete result is returned.
                var result = ArtikelLieferantData.Get(conn, null, connection.ManId, kto, artikel, auspraegungId);
                _logger.LogInformation("ArtikelController: 'GetArtikelLieferantItem' {kto}:{artikel}:{auspraegungId}", kto, artikel, auspraegungId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'GetArtikelLieferantItem': {ex}", ex.Message);
                throw;
            }
        }
        [Route("artikelkunde/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetArtikelKundeItem(string connName, [FromQuery] string kto, [FromQuery] string artikel, [FromQuery] int auspraegungId)
        {
            try
            {
                return Ok(null);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'GetArtikelLieferantItem': {ex}", ex.Message);
                throw;
            }
        }

        [Route("artikelrestlaufzeit/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetArtikelRestlaufzeitItem(string connName, [FromQuery] string kto, [FromQuery] string artikel, [FromQuery] string artikelgruppe)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // This lookup is keyed by kto, artikel and artikelgruppe instead of auspraegungId,
                // so a group value can be sent alongside or in place of a specific article.
                var result = ArtikelKundenRestlaufzeitData.Get(conn, null, connection.ManId, kto, artikel, artikelgruppe);
                _logger.LogInformation("ArtikelController: 'GetArtikelRestlaufzeitItem' {kto}:{artikel}:{artikelgruppe}", kto, artikel, artikelgruppe);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'GetArtikelRestlaufzeitItem': {ex}", ex.Message);
                throw;
            }
        }
        [Route("artikelLadungstraeger/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetArtikelLadungstraeger(string connName, [FromQuery] string artikel, [FromQuery] int auspraegungId)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                var result = ArtikelData.GetArtikelLadungstraeger(conn, null, connection.ManId, artikel, auspraegungId);
                _logger.LogInformation("ArtikelController: 'GetArtikelLadungstraeger' {artikel}:{auspraegungId}", artikel, auspraegungId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'GetArtikelLadungstraeger': {ex}", ex.Message);
                throw;
            }
        }

        [Route("pictures/{connName}")]
        [AcceptVerbs("GET")]
        public IActionResult GetPictures(string connName, [FromQuery] string artikel, [FromQuery] int auspraegungId)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                var result = ArtikelData.GetPictures(conn, null, connection.ManId, artikel, auspraegungId);
                _logger.LogInformation("ArtikelController: 'GetPictures' {artikel}:{auspraegungId}", artikel, auspraegungId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'GetPictures': {ex}", ex.Message);
                throw;
            }
        }

        /// <summary>
        /// The memo is read from the request body as one whole string, so a JSON request has to
        /// send a quoted string literal such as "Nicht stapeln", while the article number comes
        /// from the query string.
        /// </summary>
        [Route("updateMemo/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult UpdateMemo(string connName, [FromQuery] string artikel, [FromBody] string memo)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                ArtikelData.UpdateMemo(conn, null, connection.ManId, artikel, memo);
                _logger.LogInformation("ArtikelController: 'UpdateMemo' {artikel}:{memo}", artikel, memo);
                // Ok() sends 200 with an empty body; nothing from UpdateMemo is passed back to the
                // client.
                return Ok();
            }
            catch (Exception ex)
            {
                _logger.LogError("ArtikelController: 'UpdateMemo': {ex}", ex.Message);
                throw;
            }
        }
    }
}
