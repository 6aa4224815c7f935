/*
 * Serves GET api/Input/ParseInput/{connName}. It looks up the named data connection through the
 * injected ConnectionsManager and calls a stored procedure whose name ends with the field query
 * value, passing input as its inp parameter. It returns the first row as column names mapped to
 * string values.
 */
using belnetor.Data;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.Json;

namespace belnetor.Mde.App.Host
{
    [ApiController]
    [Route("api/[controller]")]
    public class InputController : ControllerBase
    {
        private readonly Microsoft.Extensions.Logging.ILogger<InputController> _logger;
        private readonly ConnectionsManager _connectionsManager;

        public InputController(Microsoft.Extensions.Logging.ILogger<InputController> logger, ConnectionsManager connectionManager)
        {
            _logger = logger;
            _connectionsManager = connectionManager;
        }


        [Route("ParseInput/{connName}")]
        [AcceptVerbs("GET")]        
        public IActionResult Get(string connName, [FromQuery] string field, [FromQuery] string input)
        {
            _logger.LogInformation("GetInput: '{connName}' input: '{input}'", connName, input);

            var c = _connectionsManager.GetDataConnection(connName);
            var cn = c.GetDbConnection();

            try
            {
                // Only letters, digits and underscores may pass, because field becomes part of the
                // procedure name. A null field skips the check and leaves just the prefix.
                if (field != null && !field.All(ch => char.IsLetterOrDigit(ch) || ch == '_'))
                    throw new ArgumentException("Invalid field name.", nameof(field));

                var sp = "abaProcMdeAppSuche" + field;

                // QueryFirst throws when no row comes back. The dynamic row is read as a
                // dictionary of column names to values.
                IDictionary<string, object> result = (IDictionary<string, object>)cn.QueryFirst(
                    sp,
                    new { inp = input }, commandType: CommandType.StoredProcedure);

                _logger.LogInformation("InputController: 'Get'-request {field}:{input} ausgeführt.", field, input);

                return Ok(result.ToDictionary(kv => kv.Key, kv => kv.Value?.ToString()));
            }
            catch (Exception ex)
            {
                _logger.LogError("InputController: 'Get'-request : {ex}", ex.Message);
                // Every failure inside the try block, including the name check, surfaces as this
                // exception.
                throw new NotSupportedException("ParseInput for '" + field + "' not supported.");
            }
        }
        
    }
}
