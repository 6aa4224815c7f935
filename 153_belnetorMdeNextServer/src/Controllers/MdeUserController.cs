/*
 * Accepts an MdeUserItem as JSON and stores it by calling Update on the database connection
 * resolved for connName. When no user is bound, the request is acknowledged with 200 and nothing
 * is written.
 */
using System;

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
public class MdeUserController : ControllerBase
{
   private readonly ILogger<MdeUserController> _logger;

   private readonly ConnectionsManager _connectionsManager;


   public MdeUserController(ILogger<MdeUserController> logger,
       ConnectionsManager connectionManager)
   {
      _logger = logger;
      _connectionsManager = connectionManager;
   }

    [Route("update/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult Update(string connName, [FromBody] MdeUserItem user)
    {
        try
        {
            // Logging runs before the null check, so the user name is read with a null-conditional
            // access.
            _logger.LogInformation("MdeUserController: 'Update':Verbindung {connName} Benutzer {UserName} - Update", 
                connName, user?.UserName);

            // The empty 200 is the same response as after a real update, so the client cannot tell
            // the two cases apart.
            if (user == null)
            {
                return Ok();
            }

            var canConnection = _connectionsManager.GetDataConnection(connName);
            canConnection.GetDbConnection().Update(null, user);

            return Ok();
        }
        catch (Exception ex)
        {
            _logger.LogError("MdeUserController: 'Update': {ex}", ex.Message);
            throw;
        }
    }
}
