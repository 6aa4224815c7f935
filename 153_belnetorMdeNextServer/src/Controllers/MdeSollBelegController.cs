/*
 * Exposes HTTP endpoints under api/MdeSollBeleg for locking, checking, freeing and querying
 * Soll-Belege and their positions, and for generating Soll-Belege from Stücklisten or Vorgänge.
 * Each action follows the same path. It resolves the connName route segment through the injected
 * ConnectionsManager, then hands that connection's database connection, a null second argument and
 * the request values to a static method of SollBelegData, MdeBelegeListData, NextSollPositionData,
 * PpsStuecklistenData or VorgangData. The result comes back as the 200 body. Every action except
 * NextSollPosition also passes the connection's ManId. The Lock actions log and rethrow all
 * exceptions, the Reliese actions turn a KeyNotFoundException into an empty 404, and the remaining
 * actions have no exception handling of their own.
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

/// <summary>
/// Routes resolve to api/MdeSollBeleg/..., and [ApiController] answers a model binding failure,
/// such as a non-numeric mdeBelId, with 400 before the action body runs.
/// </summary>
[ApiController]
[Route("api/[controller]")]
public class MdeSollBelegController : ControllerBase
{
   private readonly ILogger<MdeSollBelegController> _logger;

   /// <summary>
   /// Maps the connName segment of every route to a data connection; it is the only shared
   /// dependency besides the logger, and the controller keeps no other state between requests.
   /// </summary>
   private readonly ConnectionsManager _connectionsManager;


   public MdeSollBelegController(ILogger<MdeSollBelegController> logger, ConnectionsManager connectionManager)
   {
      _logger = logger;
      _connectionsManager = connectionManager;
   }

    /// <summary>
    /// Passes the Beleg key (sessionId, machineId, mdeBelId) and user to SollBelegData.LockBeleg. A
    /// successful call answers with an empty 200. Any exception, including a KeyNotFoundException,
    /// is logged and rethrown, so the client gets the framework's error response instead of the 404
    /// the Reliese actions return.
    /// </summary>
    [Route("lockBeleg/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult LockBeleg(string connName,
        [FromQuery]int sessionId,
        [FromQuery]string machineId,
        [FromQuery]long mdeBelId,
        [FromQuery]string user)
    {
      try
      {
         _logger.LogInformation("MdeSollBelegController: 'LockBeleg' Verbindung: '{connName}' MdeBelId: '{mdeBelId}' Benutzer: {user}", 
            connName, mdeBelId, user);

            // Resolved inside the try, so a failing lookup of connName is logged by the catch
            // blocks below as well.
            var canConnection = _connectionsManager.GetDataConnection(connName);
            // ManId comes from the resolved connection rather than from the query, so the same
            // mdeBelId sent under another connName is handled with that connection's ManId.
            SollBelegData.LockBeleg(canConnection.GetDbConnection(), null,
               canConnection.ManId,
                                            sessionId,
                                            machineId,
                                            mdeBelId,
                                            user);
      }
      catch (KeyNotFoundException ne)
      {
         // Only the exception message is logged. The bare throw keeps the original stack trace for
         // whatever handles it further up.
         _logger.LogError("MdeSollBelegController: 'LockBeleg': {ne}", ne.Message);
         throw;
      }
      catch (ReadOnlyException ne)
      {
         _logger.LogError("MdeSollBelegController: 'LockBelegPosition': {ne}", ne.Message);
         throw;
      }
      catch (Exception ex)
      {
         _logger.LogError("MdeSollBelegController: 'LockBeleg': {ex}", ex.Message);
         throw;
      }

      // Reached only when the data call returned without throwing.
      return Ok();
    }

    /// <summary>
    /// Returns whatever SollBelegData.IsSollBelegExist yields as the 200 body, so a missing Beleg
    /// is reported in the payload, not as 404. There is no try block, so exceptions from the lookup
    /// or the query leave this action without a log entry from this controller.
    /// </summary>
    [Route("isSollBelegExist/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult IsSollBelegExist(string connName,
        [FromQuery]int sessionId,
        [FromQuery]string machineId,
        [FromQuery]long mdeBelId)
    {
        _logger.LogInformation("MdeSollBelegController: 'IsSollBelegExist' Verbindung: '{connName}' MdeBelId: '{mdeBelId}'", 
            connName, mdeBelId);

        var canConnection = _connectionsManager.GetDataConnection(connName);
        var exists = SollBelegData.IsSollBelegExist(canConnection.GetDbConnection(), null,
                        canConnection.ManId,
                                    sessionId,
                                    machineId,
                                    mdeBelId);
        return Ok(exists);
    }

    /// <summary>
    /// Same flow as LockBeleg, with mdeBelPosId added to address one position of the Beleg. The
    /// info line records mdeBelId but not the position number.
    /// </summary>
    [Route("lockBelegposition/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult LockBelegPosition(string connName,
        [FromQuery]int sessionId,
        [FromQuery]string machineId,
        [FromQuery]long mdeBelId,
        [FromQuery]int mdeBelPosId,
        [FromQuery]string user)
    {
      try
      {
         _logger.LogInformation("MdeSollBelegController: 'LockBelegPosition' Verbindung: '{connName}' MdeBelId: '{mdeBelId}' Benutzer: {user}", 
            connName, mdeBelId, user);

        var canConnection = _connectionsManager.GetDataConnection(connName);
        SollBelegData.LockBelegPosition(canConnection.GetDbConnection(), null,
           canConnection.ManId,
                                        sessionId,
                                        machineId,
                                        mdeBelId,
                                        mdeBelPosId,
                                        user);
        // Returned from inside the try, so the catch blocks only ever end the action by
        // rethrowing.
        return Ok();
      }
      catch (KeyNotFoundException ne)
      {
         _logger.LogError("MdeSollBelegController: 'LockBelegPosition': {ne}", ne.Message);
         throw;
      }
      catch (ReadOnlyException ne)
      {
         _logger.LogError("MdeSollBelegController: 'LockBelegPosition': {ne}", ne.Message);
         throw;
      }
      catch (Exception ex)
      {
         _logger.LogError("MdeSollBelegController: 'LockBelegPosition': {ex}", ex.Message);
         throw;
      }
    }

    /// <summary>
    /// Operates on a Belegkennzeichen instead of a single Beleg. Only ManId, mdeBelegkennzeichen
    /// and user reach the data call, with no session, machine or Beleg id.
    /// </summary>
    [Route("relieseUnusedLockedBelege/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult RelieseUnusedSollbelege(string connName,
                [FromQuery]string mdeBelegkennzeichen,
                [FromQuery]string user)
    {
      try
        {
            _logger.LogInformation("MdeSollBelegController:  'RelieseUnusedSollbelege' Verbindung: '{connName}' MdeBelegkennzeichen: '{mdeBelegkennzeichen}' Benutzer: {user}", 
                connName, mdeBelegkennzeichen, user);

            var canConnection = _connectionsManager.GetDataConnection(connName);
            SollBelegData.RelieseUnusedLockedSollbelege(
                canConnection.GetDbConnection(), null,
                canConnection.ManId, mdeBelegkennzeichen, user);
            return Ok();
        }
      catch (KeyNotFoundException ne)
      {
         _logger.LogError("MdeSollBelegController: 'RelieseUnusedSollbelege': {ne}", ne.Message);
         // The KeyNotFoundException is consumed here, so it does not propagate. The client gets an
         // empty 404, and other exception types are still rethrown.
         return NotFound();
      }
      catch (Exception ex)
      {
         _logger.LogError("MdeSollBelegController: 'RelieseUnusedSollbelege': {ex}", ex.Message);
         throw;
      }
   }

    /// <summary>
    /// Takes the same parameter set as LockBeleg and passes it to
    /// SollBelegData.RealieseLockedBeleg. A KeyNotFoundException becomes 404.
    /// </summary>
    [Route("relieseBeleg/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult RelieseBeleg(string connName,
                [FromQuery]int sessionId,
                [FromQuery]string machineId,
                [FromQuery]long mdeBelId,
                [FromQuery]string user)
    {
      try
        {
            _logger.LogInformation("MdeSollBelegController: 'RelieseBeleg' Verbindung: '{connName}' MdeBelId: '{mdeBelId}' Benutzer: {user}", 
                connName, mdeBelId, user);
                
            var canConnection = _connectionsManager.GetDataConnection(connName);
            SollBelegData.RealieseLockedBeleg(canConnection.GetDbConnection(), null,
                canConnection.ManId, sessionId, machineId, mdeBelId, user);
            return Ok();
        }
      catch (KeyNotFoundException ne)
      {
         _logger.LogError("MdeSollBelegController: 'RelieseBeleg': {ne}", ne.Message);
         return NotFound();
      }
      catch (Exception ex)
      {
         _logger.LogError("MdeSollBelegController: 'RelieseBeleg': {ex}", ex.Message);
         throw;
      }
   }

    /// <summary>
    /// Counterpart to LockBelegPosition with the same parameters, including mdeBelPosId, passed to
    /// RelieseLockedBelegPosition.
    /// </summary>
    [Route("relieseBelegPosition/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult RelieseBelegPosition(string connName,
                [FromQuery]int sessionId,
                [FromQuery]string machineId,
                [FromQuery]long mdeBelId,
                [FromQuery]int mdeBelPosId,
                [FromQuery]string user)
    {
      try
        {
            _logger.LogInformation("MdeSollBelegController: 'RelieseBelegPosition' Verbindung: '{connName}' MdeBelId: '{mdeBelId}' Benutzer: {user}", 
                connName, mdeBelId, user);

        var canConnection = _connectionsManager.GetDataConnection(connName);
        SollBelegData.RelieseLockedBelegPosition(canConnection.GetDbConnection(), null,
            canConnection.ManId, sessionId, machineId, mdeBelId, mdeBelPosId, user);
        return Ok();
      }
      catch (KeyNotFoundException ne)
      {
         _logger.LogError("MdeSollBelegController: 'RelieseBelegPosition': {ne}", ne.Message);
         return NotFound();
      }
      catch (Exception ex)
      {
         _logger.LogError("MdeSollBelegController: 'RelieseBelegPosition': {ex}", ex.Message);
         throw;
      }
   }

    /// <summary>
    /// Same parameters as RelieseBeleg, without a position number, passed to
    /// RelieseLockedBelegPositionen. Error handling matches the other Reliese actions.
    /// </summary>
    [Route("relieseBelegPositionen/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult RelieseBelegPositionen(string connName,
                [FromQuery]int sessionId,
                [FromQuery]string machineId,
                [FromQuery]long mdeBelId,
                [FromQuery]string user)
    {
        try
        {
            _logger.LogInformation("MdeSollBelegController: 'RelieseBelegPositionen' Verbindung: '{connName}' MdeBelId: '{mdeBelId}' Benutzer: {user}", 
                connName, mdeBelId, user);

        var canConnection = _connectionsManager.GetDataConnection(connName);
        SollBelegData.RelieseLockedBelegPositionen(canConnection.GetDbConnection(), null,
            canConnection.ManId, sessionId, machineId, mdeBelId, user);
        return Ok();
      }
      catch (KeyNotFoundException ne)
      {
         _logger.LogError("MdeSollBelegController: 'RelieseBelegPositionen': {ne}", ne.Message);
         return NotFound();
      }
      catch (Exception ex)
      {
         _logger.LogError("MdeSollBelegController: 'RelieseBelegPositionen': {ex}", ex.Message);
         throw;
      }
   }

    /// <summary>
    /// The whole query arrives as a JSON NextSollPositionRequestItem and goes unchanged to
    /// NextSollPositionData.Get. Unlike the other actions, no ManId from the connection is added.
    /// [ApiController] rejects an empty body with 400, so request is non-null when its
    /// SollBelegMdeBelId is logged.
    /// </summary>
    [Route("nextsollposition/{connName}")]
    [AcceptVerbs("POST")]
    public IActionResult NextSollPosition(string connName, [FromBody] NextSollPositionRequestItem request)
    {
        _logger.LogInformation("MdeSollBelegController: 'NextSollPosition' Verbindung:'{connName}' SollBelegId: {SollBelegMdeBelId}",
                                        connName, request.SollBelegMdeBelId);

        var canConnection = _connectionsManager.GetDataConnection(connName);
        var result = NextSollPositionData.Get(canConnection.GetDbConnection(), null, request);
        return Ok(result);
    }

    /// <summary>
    /// Reads from MdeBelegeListData rather than SollBelegData. The user query value appears only in
    /// the log line and is not passed to the data call.
    /// </summary>
    [Route("getsollbelegpositionsstatus/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetSollBelegPositionsStatus(string connName,
        [FromQuery]int sessionId,
        [FromQuery]string machineId,
        [FromQuery]long mdeBelId,
        [FromQuery]string user)
    {
        
        _logger.LogInformation("MdeSollBelegController: 'GetSollBelegPositionsStatus' Verbindung: '{connName}' MdeBelId: '{mdeBelId}' Benutzer: {user}", 
            connName, mdeBelId, user);

        var canConnection = _connectionsManager.GetDataConnection(connName);
        var result = MdeBelegeListData.GetSollBelegPositionsStatus(canConnection.GetDbConnection(), null,
                        canConnection.ManId,
                        sessionId,
                        machineId,
                        mdeBelId);
                                    
        return Ok(result);
    }

    /// <summary>
    /// Passes article, Ausprägung, Belegkennzeichen and menge to
    /// PpsStuecklistenData.GenerateSollBeleg and returns its result. menge is bound from the query
    /// string as decimal using the invariant culture, so a value like 2.5 is read with a dot as
    /// separator.
    /// </summary>
    [Route("GetStuecklistenSollBeleg/{connName}")]
    [AcceptVerbs("GET")]
    public IActionResult GetStuecklistenSollBeleg(string connName, 
        [FromQuery] string artikel,
        [FromQuery] int auspraegungId,
        [FromQuery] string belegkennzeichen,
        [FromQuery] decimal menge)
    {
        _logger.LogInformation("MdeSollBelegController: 'GetStuecklistenSollBeleg' Benutzer: '{connName}' Beleg: {belegkennzeichen} Artikel: '{artikelnummer}' AuspraegungId: {auspraegungId}", 
                                    connName, belegkennzeichen, artikel, auspraegungId);

        var canConnection = _connectionsManager.GetDataConnection(connName);
        var result = PpsStuecklistenData.GenerateSollBeleg(canConnection.GetDbConnection(), null,
                        canConnection.ManId, artikel, auspraegungId, belegkennzeichen, menge);
        return Ok(result);
    }

    /// <summary>
    /// All six values are path segments, so each must be present for the route to match. vorId and
    /// validDays must parse as int, or [ApiController] answers 400.
    /// </summary>
    [Route("GetAbfVorgangSollBeleg/{connName}/{abfBereich}/{belegkennzeichen}/{empfaenger}/{vorId}/{validDays}")]
    [AcceptVerbs("GET")]
    public IActionResult GetVKVorgangSollBeleg(string connName, string abfBereich, string belegkennzeichen, string empfaenger, int vorId,  int validDays)
    {
        _logger.LogInformation("GetVKVorgangSollBeleg: 'GetAbfVorgangSollBeleg' Connection: '{connName}' AbfBereich: {abfBereich} Empfaenger: '{empfaenger}'", 
            connName, abfBereich, empfaenger);
            
        var canConnection = _connectionsManager.GetDataConnection(connName);
        // abfBereich is reduced to a flag by comparing its upper-cased form with VK. For example,
        // vk or Vk give true, while any other value such as EK gives false. belegkennzeichen is
        // passed last, after validDays, regardless of its position in the route.
        var item = VorgangData.GenerateSollBeleg(canConnection.GetDbConnection(), null,
            canConnection.ManId,
            abfBereich.ToUpper() == "VK",
            empfaenger,
            vorId,
            validDays, 
            belegkennzeichen);
        return Ok(item);
    }
}
