/*
 * Looks up Mitarbeiter data for a named connection through two overloads of MitarbeiterData.Get.
 * One is keyed by a userName query value. The other takes a nummer from the query plus a list of
 * card numbers sent in the JSON body of a POST. Both resolve connName through ConnectionsManager,
 * pass the connection's ManId and a null second argument, and return the data result as the 200
 * body.
 */
using System;
using System.Collections.Generic;
using System.Data;
using belnetor.Data;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using belnetor.MdeNext.Data;
using belnetor.Waage;

namespace belnetor.MdeNext.Server.Controllers;

[ApiController]
[Route("api/[controller]")]
public class MitarbeiterController : ControllerBase
{
   private readonly ILogger<MitarbeiterController> _logger;

   private readonly ConnectionsManager _connectionsManager;


   public MitarbeiterController(ILogger<MitarbeiterController> logger,
                                            ConnectionsManager connectionManager)
   {
      _logger = logger;
      _connectionsManager = connectionManager;
   }

    /// <summary>
    /// The info line is written only after the lookup succeeded. Failures are logged by message and
    /// rethrown, so the framework decides the error response.
    /// </summary>
    [Route("{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult Get(string connName, [FromQuery] string userName)
    {
      try
      {
         var canConnection = _connectionsManager.GetDataConnection(connName);
         IDbConnection con = canConnection.GetDbConnection();
         var result = MitarbeiterData.Get(con, null, canConnection.ManId, userName);
         _logger.LogInformation($"MitarbeiterController: 'Get' ausgeführt.");
         return Ok(result);
      }
      catch (Exception ex)
      {
         _logger.LogError("MitarbeiterController: 'Get': {ex}", ex.Message);
         throw;
      }
   }

    /// <summary>
    /// nummer and kartennummern go together to the five-argument overload. With [ApiController], an
    /// empty body is rejected with 400, while an empty JSON list is bound and passed on as is.
    /// </summary>
    [Route("getmitarbeiter/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult GetMitarbeiter(string connName, [FromQuery] string nummer, [FromBody] List<string> kartennummern)
    {
      try
      {
         var canConnection = _connectionsManager.GetDataConnection(connName);
         IDbConnection con = canConnection.GetDbConnection();
         var result = MitarbeiterData.Get(con, null, canConnection.ManId, nummer, kartennummern);
         _logger.LogInformation($"MitarbeiterController: 'GetMitarbeiter' ausgeführt.");
         return Ok(result);
      }
      catch (Exception ex)
      {
         _logger.LogError("MitarbeiterController: 'GetMitarbeiter' : {ex}", ex.Message);
         throw;
      }

    }
}
