/*
 * Serves stock and Palette lookups for a named connection. Each action resolves connName through
 * ConnectionsManager and passes the connection's database connection, a null second argument and
 * its ManId to a static method of PalettenBestandData or PaletteData, returning the result as the
 * 200 body. Three actions query stock by article, Ausprägung and platzId, and two of them also
 * take a mengeart. The other two fetch a Palette or its Sperrgrund by versandeinheit and
 * belegjahr. Every action logs the exception message and rethrows, so no error is turned into a
 * status code here.
 */
using System;
using System.Data;
using belnetor.Data;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using belnetor.MdeNext.Data;
using belnetor.Mde.Next.Data;
using belnetor.Waage;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class PalettenController : ControllerBase
{
   private readonly ILogger<PalettenController> _logger;

   private readonly ConnectionsManager _connectionsManager;

   public PalettenController(ILogger<PalettenController> logger, ConnectionsManager connectionManager)
   {
      _logger = logger;
      _connectionsManager = connectionManager;
   }

    /// <summary>
    /// mengeart is bound as short, so a query value outside -32768 to 32767 fails binding and
    /// [ApiController] answers 400 before the data call.
    /// </summary>
    [Route("GetBestand/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetBestand(string connName,
        [FromQuery]string artikelnummer,
        [FromQuery]int auspraegungId,
        [FromQuery]int platzId,
        [FromQuery]short mengeart)
    {
      try
      {
         var canConnection = _connectionsManager.GetDataConnection(connName);
         IDbConnection con = canConnection.GetDbConnection();
         var result = PalettenBestandData.GetLagerplatzBestand(con, null,
            canConnection.ManId, artikelnummer, auspraegungId, platzId, mengeart);
         // Logged after the call returns, so only completed lookups leave an info line. Failed
         // ones appear only in the error log.
         _logger.LogInformation("PalettenController: 'GetBestandPaletten' für Parameter: {artikelnummer}:{auspraegungId}:{platzId}:{mengeart} ausgeführt.",
            artikelnummer, auspraegungId, platzId, mengeart);
         return Ok(result);
      }
      catch (Exception ex)
      {
         _logger.LogError("PalettenController: 'GetBestand': {ex}", ex.Message);
         throw;
      }
    }

    /// <summary>
    /// Takes exactly the same inputs as GetBestand. The two endpoints differ only in calling
    /// GetLagerplatzBestandVater instead of GetLagerplatzBestand.
    /// </summary>
    [Route("GetBestandVater/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetBestandVater(string connName,
        [FromQuery]string artikelnummer,
        [FromQuery]int auspraegungId,
        [FromQuery]int platzId,
        [FromQuery]short mengeart)
    {
      try
      {
         var canConnection = _connectionsManager.GetDataConnection(connName);
         IDbConnection con = canConnection.GetDbConnection();
         var result = PalettenBestandData.GetLagerplatzBestandVater(con, null,
            canConnection.ManId, artikelnummer, auspraegungId, platzId, mengeart);
         _logger.LogInformation("PalettenController: 'GetBestandPalettenVater' für Parameter: {artikelnummer}:{auspraegungId}:{platzId}:{mengeart} ausgeführt.",
            artikelnummer, auspraegungId, platzId, mengeart);
         return Ok(result);
      }
      catch (Exception ex)
      {
         _logger.LogError("PalettenController: 'GetBestand': {ex}", ex.Message);
         throw;
      }

    }

    /// <summary>
    /// Takes no mengeart. The article, Ausprägung and platz filter goes to GetPalettenBestandFlat.
    /// </summary>
    [Route("GetPositionenBestand/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetPositionenBestand(string connName,
        [FromQuery]string artikelnummer,
        [FromQuery]int auspraegungId,
        [FromQuery]int platzId)
    {
      try
      {

         var canConnection = _connectionsManager.GetDataConnection(connName);
         IDbConnection con = canConnection.GetDbConnection();
         var result = PalettenBestandData.GetPalettenBestandFlat(con, null,
            canConnection.ManId, artikelnummer, auspraegungId, platzId);
         _logger.LogInformation("PalettenController: 'GetPositionenBestand' für Parameter: {artikelnummer}:{auspraegungId}:{platzId} ausgeführt.",
            artikelnummer, auspraegungId, platzId);
         return Ok(result);
      }
      catch (Exception ex)
      {
         _logger.LogError("PalettenController: 'GetPositionenBestand': {ex}", ex.Message);
         throw;
      }

    }

    /// <summary>
    /// belegjahr is optional. When the query omits it, null reaches PaletteData.Get, so
    /// ?versandeinheit=123 is passed on as (123, null). This action logs before the lookup, so a
    /// failing request still leaves an info line.
    /// </summary>
    [Route("Get/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult Get(string connName, [FromQuery] long versandeinheit, [FromQuery] short? belegjahr = null)
    {
      try
      {
            _logger.LogInformation("PalettenController: 'Get'-Request für Parameter: {versandeinheit}:{belegjahr} ausgeführt.",
                versandeinheit, belegjahr);
            var canConnection = _connectionsManager.GetDataConnection(connName);
            IDbConnection con = canConnection.GetDbConnection();

            var item = PaletteData.Get(con, null, canConnection.ManId, versandeinheit, belegjahr);
            return Ok(item);
      }
      catch (Exception ex)
      {
         _logger.LogError("PalettenController: 'Get': {ex}", ex.Message);
         throw;
      }
   }


    /// <summary>
    /// Here belegjahr is a non-nullable short, unlike the optional one in Get, so
    /// PaletteData.GetPaletteSperrgrund always receives a number, never null.
    /// </summary>
    [Route("sperrgrund/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetSperrgrund(string connName, [FromQuery] long versandeinheit, [FromQuery] short belegjahr)
    {
      try
      {
            var canConnection = _connectionsManager.GetDataConnection(connName);
            IDbConnection con = canConnection.GetDbConnection();

            var item = PaletteData.GetPaletteSperrgrund(con, null, canConnection.ManId, versandeinheit, belegjahr);
            // Written only after the lookup returned, so a failing request leaves just the error
            // entry below.
            _logger.LogInformation("PalettenController: 'GetPaletteSperrgrund' für Parameter: {versandeinheit}:{belegjahr}",
                versandeinheit, belegjahr);
            return Ok(item);
      }
      catch (Exception ex)
      {
         _logger.LogError("PalettenController: 'GetPaletteSperrgrund': {ex}", ex.Message);
         throw;
      }
   }
}
