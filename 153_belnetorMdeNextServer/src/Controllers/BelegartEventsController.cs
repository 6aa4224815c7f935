/*
 * Forwards event requests, posted as JSON bodies, to MdeBelegartenEventData.ProcessBelegartEvent
 * on the connection named in the route, under api/BelegartEvents. The three actions differ only in
 * the type argument and in how much of the returned sequence they send back. processevent returns
 * the whole result typed as ValidationMessage, while processuserinput and processinitfield ask for
 * MdeBelegartenEventRequest results and return only the last one. No ManId is passed here; only
 * the request body reaches the data layer.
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
    public class BelegartEventsController : ControllerBase
    {
        private readonly ILogger<BelegartEventsController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public BelegartEventsController(ILogger<BelegartEventsController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }
    
        [Route("processevent/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult ProcessEvent(string connName, [FromBody] MdeBelegartenEventRequest request)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // The full sequence is returned, so the client receives every ValidationMessage
                // the processing yields, serialized as an empty JSON array when it yields none.
                var result = MdeBelegartenEventData.ProcessBelegartEvent<ValidationMessage>(conn, null, request);

                _logger.LogInformation("BelegartEventsController: 'ProcessEvent' {request}", request);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("BelegartEventsController: 'ProcessEvent': {ex}", ex.Message);
                throw;
            }
        }

        [Route("processuserinput/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult ProcessUserInput(string connName, [FromBody] MdeBelegartenEventRequest request)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // LastOrDefault keeps only the final MdeBelegartenEventRequest; with three results
                // only the third is returned, and with none the value is null, which the default
                // formatters send as 204 No Content.
                var result = MdeBelegartenEventData.ProcessBelegartEvent<MdeBelegartenEventRequest>(conn, null, request).LastOrDefault();
                _logger.LogInformation("BelegartEventsController: 'ProcessUserInput' {request}", request);
                return Ok(result);
            }
            catch (Exception ex)
            {
                _logger.LogError("BelegartEventsController: 'ProcessUserInput': {ex}", ex.Message);
                throw;
            }
        }

        [Route("processinitfield/{connName}")]
        [AcceptVerbs("POST")]
        public IActionResult ProcessInitField(string connName, [FromBody] MdeBelegartenEventRequest request)
        {
            try
            {
                var connection = _connectionsManager.GetDataConnection(connName);
                var conn = connection.GetDbConnection();

                // Identical to ProcessUserInput apart from the route and the log text; any
                // difference in handling rests on what the request body carries.
                var result = MdeBelegartenEventData.ProcessBelegartEvent<MdeBelegartenEventRequest>(conn, null, request).LastOrDefault();
                _logger.LogInformation("BelegartEventsController: 'ProcessInitField' {request}", request);
                return Ok(result);
            }

            catch(Exception ex)
            {
                _logger.LogError("BelegartEventsController: 'ProcessInitField': {ex}", ex.Message);
                throw;
            }
        }
    }
}
