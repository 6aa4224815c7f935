/*
 * Saves and deletes BelegartenUserFavoritenItem entries, received as JSON bodies, on the
 * connection named in the route under api/BelegartenUserFavoriten. Both actions use POST and hand
 * the whole item to BelegartenUserFavoritenData without a ManId. Saving answers with the item's
 * ID, and deleting answers with an empty 200.
 */
using System;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using belnetor.Data;
using belnetor.MdeNext.Data;

namespace belnetor.MdeNext.Server.Controllers
{
    [ApiController]
    [Route("api/[controller]")]
    public class BelegartenUserFavoritenController : ControllerBase
    {
        private readonly ILogger<BelegartenUserFavoritenController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public BelegartenUserFavoritenController(ILogger<BelegartenUserFavoritenController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }
    
        [Route("{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult Post(string connName, [FromBody] BelegartenUserFavoritenItem item)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                BelegartenUserFavoritenData.Save(conn, null, item);
                _logger.LogInformation("BelegartenUserFavoritenController: 'Post'-request {item}", item);
                // item.ID is read only after Save has returned, so an ID that Save assigns to the
                // passed item is what the client receives.
                return Ok(item.ID);
            }
            catch (Exception ex)
            {
                _logger.LogError("BelegartenUserFavoritenController: 'Post': {ex}", ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Deletion also uses POST so the item can travel in the request body; the delete route
        /// segment is what separates it from saving on the same controller.
        /// </summary>
        [Route("delete/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult Delete(string connName, [FromBody] BelegartenUserFavoritenItem item)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                BelegartenUserFavoritenData.Delete(conn, null, item);
                _logger.LogInformation("BelegartenUserFavoritenController: 'Delete' {item}", item);
                // The response carries no body; the client learns success only from the 200
                // status.
                return Ok();
            }
            catch (Exception ex)
            {
                _logger.LogError("BelegartenUserFavoritenController: 'Delete': {ex}", ex.Message);
                throw;
            }
        }
    }
}
